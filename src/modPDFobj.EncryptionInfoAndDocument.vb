' Builds and loads the standard password-based PDF encryption settings and keeps the document's
' table of PDF objects. One DocEncryptionInfo constructor creates new O/U (and OE/UE/Perms for
' revisions 5 and 6) values and a document key from a password. Another parses an existing
' /Encrypt dictionary, derives the key and rejects a wrong password. GetEncryptionObjDictStr turns
' the stored values back into a writable dictionary. PDFobj_Document holds every object in
' InternalObjects, keyed by an ID-and-generation string, and a set of reserved IDs. Each helper
' that touches InternalObjects locks InternalObjects and then ReservedObjIDs, in that order.
Imports System.Threading

Partial Public Module modPDFobj
    Partial Public Class DocEncryptionInfo

        'AUG2025

        'V5 only


        Public ReadOnly docCryptFilters() As CryptFilter = New CryptFilter() {}

        ''' <summary>
        ''' Sets up encryption for a document being written, using one password as both owner and
        ''' user password. The revision, version, key length and crypt method come from encType, and
        ''' the stored values feed GetEncryptionObjDictStr later.
        ''' </summary>
        Public Sub New(ByVal inpDoc As PDFobj_Document, ByVal encType As PDFencryptionType, ByVal encPassword As String, ByVal trailerIDarrayStr As String)
            ' Any encType not above zero returns at once, leaving the fields at their initial
            ' values and docCryptFilters empty.
            If Not (encType > 0) Then Return

            ' Owner and user password are the same string, so either one opens the output with
            ' full owner rights.
            Dim ownerPassword As String = encPassword
            Dim userPassword As String = encPassword
            Dim encryptMetadata As Boolean = True
            docTrailerIDarrayStr = trailerIDarrayStr

            Dim numStrings As Integer
            Dim docIDstrings(0) As String
            ' Only the first string of the trailer /ID array is used; it is turned from PDF string
            ' syntax into raw characters because the R2 to R4 key algorithms hash it.
            PDFstr_SeparateArray(trailerIDarrayStr, docIDstrings, numStrings)
            Dim docIDparseStr As String = PDFstr_PDFstringToString(docIDstrings(0))

            ' The same permissions value is passed to every algorithm below and is also hard-coded
            ' in GetEncryptionObjDictStr, so /P and the values derived from it agree.
            Dim pValue As Integer = -1028
            Dim rValue As Integer = 0
            Dim lenCryptDict As Integer = 0
            Dim vValue As Integer = 0
            Dim cfmStr As String = ""

            'PDF Ref Table 3.19
            Select Case encType
                Case PDFencryptionType.None
                    rValue = 0
                    vValue = 0
                    lenCryptDict = 0
                    cfmStr = ""
                ' R and V choose the key algorithms and the dictionary layout. lenCryptDict is in
                ' bits and becomes the crypt filter length in bytes further down.
                Case PDFencryptionType.Version1pt3_RC4_40bit
                    '1.3
                    rValue = 2
                    vValue = 1
                    lenCryptDict = 40
                    cfmStr = "/V2"
                Case PDFencryptionType.Version1pt5_RC4_128bit
                    '1.5
                    rValue = 4
                    vValue = 4
                    lenCryptDict = 128
                    cfmStr = "/V2"
                Case PDFencryptionType.Version1pt6_AES2_128bit
                    '1.6
                    rValue = 4
                    vValue = 4
                    lenCryptDict = 128
                    cfmStr = "/AESV2"
                Case PDFencryptionType.Version1pt8_AES3_256bit_XL3
                    '1.7
                    rValue = 5
                    vValue = 5
                    lenCryptDict = 256
                    cfmStr = "/AESV3"
                Case PDFencryptionType.Version1pt9_AES3_256bit_XL8
                    rValue = 6
                    vValue = 5
                    lenCryptDict = 256
                    cfmStr = "/AESV3"
                ' An unlisted encType leaves rValue at 0, which the second Select rejects with an
                ' exception.
                Case Else
                    'Unknown

            End Select

            Dim newOwnerKey As String = ""
            Dim newUserKey As String = ""
            Dim newOwnerKeyE As String = ""
            Dim newUserKeyE As String = ""
            Dim docKey As String = ""

            If rValue < 5 Then
            ElseIf rValue = 5 Then
            Else
                MsgBox("Still need to program this")
            End If

            Dim newPagesPermsStr As String = ""

            ' None of the cases above produces R 3, so only R 4 reaches the shared 3/4 branch.
            Select Case rValue
                Case 2
                    'PDF 1.3
                    newOwnerKey = PDFstr_Crypt_Alg3pt3_ComputeO(ownerPassword, rValue, lenCryptDict, userPassword)
                    newUserKey = PDFstr_Crypt_Alg3pt4_ComputeU_R2(userPassword, newOwnerKey, pValue, docIDparseStr, rValue, encryptMetadata, lenCryptDict)
                    ' The key is derived from the owner password through the freshly computed O
                    ' and U, the same path the reading constructor uses, so a reader that opens
                    ' the output gets the same key.
                    docKey = PDFstr_Crypt_GetDocKeyFromPassword(ownerPassword, newOwnerKey, newUserKey, pValue, docIDparseStr, rValue, encryptMetadata, lenCryptDict, vValue, newOwnerKeyE, newUserKeyE)
                Case 3,
                     4
                    '1.4, 1.5
                    '   PDF Ref. 1.5: Table 3.22
                    newOwnerKey = PDFstr_Crypt_Alg3pt3_ComputeO(ownerPassword, rValue, lenCryptDict, userPassword)
                    ' For R 3 and 4 only U is computed differently from R 2; O and the key
                    ' derivation are shared.
                    newUserKey = PDFstr_Crypt_Alg3pt5_ComputeU_R3orR4(userPassword, newOwnerKey, pValue, docIDparseStr, rValue, encryptMetadata, lenCryptDict)
                    docKey = PDFstr_Crypt_GetDocKeyFromPassword(ownerPassword, newOwnerKey, newUserKey, pValue, docIDparseStr, rValue, encryptMetadata, lenCryptDict, vValue, newOwnerKeyE, newUserKeyE)

                Case 5
                    'PDF 1.7
                    Dim tempKeyBytes() As Byte
                    ' For R 5 and 6 the key is not derived from the password. It is 32 random
                    ' bytes, one per bit/8 of the 256-bit length, held as a string of byte values.
                    ReDim tempKeyBytes(0 To 31)
                    ArrayB_Randomize(tempKeyBytes, 0, tempKeyBytes.Length)
                    docKey = ArrayB_GetString(tempKeyBytes, 0, tempKeyBytes.Length)


                    newUserKey = PDFstr_Crypt_Alg3pt8_ComputeUandUE(docKey, userPassword, rValue, lenCryptDict, ownerPassword, newUserKeyE)
                    ' O must be computed after U, because the O/OE algorithm takes the finished U
                    ' string as input.
                    newOwnerKey = PDFstr_Crypt_Alg3pt9_ComputeOandOE(docKey, ownerPassword, rValue, lenCryptDict, newUserKey, newOwnerKeyE)

                    'Check, to make sure it's all OK
                    newPagesPermsStr = PDFstr_Crypt_Alg3pt10_ComputePerms(docKey, pValue, encryptMetadata)
                    ' Perms encrypts P and the metadata flag with the document key, and checking
                    ' it right away confirms the key and Perms agree. The result has no effect on
                    ' what follows.
                    Dim checkPermsOK As Boolean = PDFstr_Crypt_Alg3pt13_ValidatePerms(docKey, newPagesPermsStr, pValue, encryptMetadata)
                    If checkPermsOK = False Then
                        checkPermsOK = checkPermsOK
                    End If

                Case 6
                    Dim tempKeyBytes() As Byte
                    ReDim tempKeyBytes(0 To 31)
                    ArrayB_Randomize(tempKeyBytes, 0, tempKeyBytes.Length)
                    docKey = ArrayB_GetString(tempKeyBytes, 0, tempKeyBytes.Length)

                    newUserKey = PDFstr_Crypt_Alg3pt8_ComputeUandUE(docKey, userPassword, rValue, lenCryptDict, ownerPassword, newUserKeyE)
                    newOwnerKey = PDFstr_Crypt_Alg3pt9_ComputeOandOE(docKey, ownerPassword, rValue, lenCryptDict, newUserKey, newOwnerKeyE)

                    newPagesPermsStr = PDFstr_Crypt_Alg3pt10_ComputePerms(docKey, pValue, encryptMetadata)
                    Dim checkPermsOK As Boolean = PDFstr_Crypt_Alg3pt13_ValidatePerms(docKey, newPagesPermsStr, pValue, encryptMetadata)
                    If checkPermsOK = False Then
                        checkPermsOK = checkPermsOK
                    End If

                    'PDF 2.0
                    MsgBox("Still need to program this")

                ' Reached for R 0, meaning an encType outside the first Select or a None value
                ' that got past the early return.
                Case Else
                    Throw New PDFobj_Exception(Nothing, "Unknown encrytion value: R = " & rValue)
            End Select

            ' The output uses one crypt filter, and both stream and string encryption point to it
            ' at index 0.
            docCryptFilterCount = 1
            docCryptFilterIdx_StmF = 0
            docCryptFilterIdx_StrF = 0
            ReDim docCryptFilters(0)
            ' The length passed is lenCryptDict / 8, so 40 bits gives 5, 128 gives 16 and 256
            ' gives 32 bytes.
            docCryptFilters(0) = New CryptFilter("/StdCF", _
                                                  cfmStr, _
                                                  "/DocOpen", _
                                                  lenCryptDict / 8) 'Convert bits to bytes
            ' Streams and strings always share one encryption type in written output.
            docEncryptionType_Streams = encType
            docEncryptionType_Strings = encType
            docTrailerIDarrayStr = trailerIDarrayStr

            ' The password stored here is the owner password, which equals the user password in
            ' this constructor.
            objEncryptDocKey = docKey
            objEncryptMetadata = encryptMetadata
            objEncryptOpenPassword = ownerPassword
            objEncryptOwnerKey = newOwnerKey
            objEncryptUserKey = newUserKey
            objEncryptOwnerKeyE = newOwnerKeyE
            objEncryptUserKeyE = newUserKeyE
            objEncryptPermsStr = newPagesPermsStr

            'AUG2025 - Add in a dictionary object for this encryption object
            Dim encryptDictStr As String = PDFstr_BuildObject_DocEncrypt(0, 0,
                                                                         newOwnerKey, newUserKey,
                                                                         encType, encryptMetadata, newOwnerKeyE, newUserKeyE, newPagesPermsStr,
                                                                         pValue, False)
            ' The dictionary is built with object ID 0 and generation 0 and no obj/endobj wrapper.
            ' It serves as an in-memory record only, and GetEncryptionObjDictStr produces the
            ' version that gets written.
            objEncryptDictRef = encryptDictStr
            objEncryptDictObj = New PDFobj_Dict(inpDoc, 0, 0, "",
                                               -1, -1, -1, -1, objEncryptDictRef)
        End Sub


        ''' <summary>
        ''' Returns the /Encrypt dictionary text for the given object ID and generation from the
        ''' values stored by a constructor. With includeHeaderAndTrailer it is passed on to the
        ''' builder, which adds the object framing.
        ''' </summary>
        Public Function GetEncryptionObjDictStr(ByVal objID As Integer, ByVal objGen As UInt16, Optional ByVal includeHeaderAndTrailer As Boolean = False) As String
            ' The stream type stands for both, which matches the writing constructor where both
            ' types are set to the same value.
            Dim encType As PDFencryptionType = docEncryptionType_Streams
            Dim encryptMetadata As Boolean = objEncryptMetadata
            Dim newOwnerKey As String = objEncryptOwnerKey
            Dim newUserKey As String = objEncryptUserKey
            Dim newOwnerKeyE As String = objEncryptOwnerKeyE
            Dim newUserKeyE As String = objEncryptUserKeyE
            Dim newPagesPermsStr As String = objEncryptPermsStr

            ' Perms is recomputed here with the same -1028 that the constructor uses and that is
            ' written as /P below, so the P and Perms of the written dictionary stay in step.
            newPagesPermsStr = PDFstr_Crypt_Alg3pt10_ComputePerms(objEncryptDocKey, -1028, objEncryptMetadata)

            ' P is passed as the literal -1028 again, matching the Perms computed just above.
            Dim s As String = PDFstr_BuildObject_DocEncrypt(objID, objGen,
                                                    newOwnerKey, newUserKey,
                                                    encType, encryptMetadata, newOwnerKeyE, newUserKeyE, newPagesPermsStr,
                                                    -1028, includeHeaderAndTrailer)
            Return s
        End Function

        ''' <summary>
        ''' Records only the encryption type for streams and strings. PDFobj_Document uses it with
        ''' None as the default output setting, with no keys or filters.
        ''' </summary>
        Public Sub New(ByVal encType As PDFencryptionType)
            docEncryptionType_Streams = encType
            docEncryptionType_Strings = encType
        End Sub

        ''' <summary>
        ''' Reads an existing file's /Encrypt entry, builds its crypt filters, derives the document
        ''' key from openPassword and checks that password as owner, then as user. On failure it
        ''' closes fNum and throws PDFobj_PasswordException. tempObjIDs, tempObjGens and
        ''' tempObjOffsets are parallel arrays of the file's object table.
        ''' </summary>
        Public Sub New(ByVal inpDoc As PDFobj_Document, ByVal openPassword As String, ByVal encryptDictRef As String, ByVal pdfFileName As String, ByVal fNum As Int64, ByVal trailerIDarrayStr As String,
                       ByRef tempObjIDs() As Integer, ByRef tempObjGens() As UInt16, ByRef tempObjOffsets() As Long, ByVal tempObjCount As Integer)
            docTrailerIDarrayStr = trailerIDarrayStr

            ' An empty encrypt reference means the file is not encrypted; both types become None
            ' and no password is kept.
            If encryptDictRef = "" Then
                'File is unencrypted. Set the encryption type to "none"

                Me.docEncryptionType_Streams = PDFencryptionType.None
                Me.docEncryptionType_Strings = PDFencryptionType.None
                objEncryptOpenPassword = ""
                Exit Sub
            End If

            ' The filters are read only while none have been counted, and the fill loop below
            ' depends on the count starting at zero.
            If Me.docCryptFilterCount > 0 Then
                'Already loaded, drop this call
                Exit Sub
            End If

            'If we're here, the file is encrypted and we have something passed over for the "Encrypt" dictionary

            'Parse the dictionary, get the relevant settings
            Dim docIDstrings() As String
            ReDim docIDstrings(0)
            Dim numIDs As Integer = 0
            ' As when writing, only the first /ID string takes part in the key algorithms.
            PDFstr_SeparateArray(trailerIDarrayStr, docIDstrings, numIDs)
            Dim docIDparseStr As String = PDFstr_PDFstringToString(docIDstrings(0))

            Dim encryptObjStr As String = ""
            Dim encryptDictObj As PDFobj_Dict = Nothing
            Dim refIsObjRef As Boolean = False
            Dim objRefID As Integer = 0
            Dim objRefGen As UInt16 = 0
            ' encryptDictRef is either an "ID gen R" reference or the dictionary text itself. For
            ' a reference, the object is read from the file at its table offset.
            refIsObjRef = PDFstr_ParseObjectRef(encryptDictRef, objRefID, objRefGen)
            If refIsObjRef = True Then
                'Find it
                Dim m As Integer
                ' The loop does not stop at a match, so if the table holds the same ID and
                ' generation twice, the later entry is the one used.
                For m = 0 To tempObjCount - 1
                    If tempObjIDs(m) = objRefID AndAlso tempObjGens(m) = objRefGen Then
                        encryptObjStr = inpDoc.PDFreadFile_GetEntireObjectHeader(pdfFileName, tempObjOffsets(m), False, fNum, Nothing)
                        encryptDictObj = New PDFobj_Dict(inpDoc, 0, 0, "",
                                           -1, -1, -1, -1, encryptObjStr)
                    End If
                Next m
            Else
                'If we're here, the encrypt dictionary itself was passed over, not an object reference
                encryptDictObj = New PDFobj_Dict(inpDoc, 0, 0, "",
                                           -1, -1, -1, -1, encryptDictRef)
            End If

            ' A missing /CF gives an empty string, which parses to a dictionary with no
            ' properties. The ReDim (0 To -1) below then yields an empty filter array.
            Dim cfDictStr As String = encryptDictObj.GetPropValue("/CF", "", True, False)
            Dim cfDictObj As New PDFobj_Dict(inpDoc, 0, 0, "",
                                           -1, -1, -1, -1, cfDictStr)

            Me.objEncryptDictRef = encryptDictRef


            Dim numFilters As Integer = cfDictObj.GetNumProps()
            ' Each /CF entry is a named sub-dictionary, and the entry name (such as /StdCF)
            ' becomes the filter name that /StmF and /StrF refer to.
            ReDim docCryptFilters(0 To numFilters - 1)
            Dim k As Integer
            For k = 0 To numFilters - 1
                Dim filterPropStr As String = cfDictObj.GetPropValue_ByIndex(k, "", True)
                Dim filterDictObj As New PDFobj_Dict(inpDoc, 0, 0, "",
                                           -1, -1, -1, -1, filterPropStr)
                Dim filterSpecificSettings As New PDFobj_Dict(inpDoc, 0, 0, "",
                                           -1, -1, -1, -1, cfDictObj.GetPropValue_ByIndex(k, "", False))
                ' /AuthEvent defaults to DocOpen when absent; /CFM and /Length default to empty
                ' strings.
                Dim filterAuthEvent As String = filterSpecificSettings.GetPropValue("/AuthEvent", "DocOpen", True, False)
                Dim filterCFM As String = filterSpecificSettings.GetPropValue("/CFM", "", True, False)
                Dim filterLen As String = filterSpecificSettings.GetPropValue("/Length", "", True, False)
                ' Filters fill from index docCryptFilterCount, which is zero here, so index k and
                ' the count stay equal.
                docCryptFilters(docCryptFilterCount) = New CryptFilter(cfDictObj.GetPropName_ByIndex(k), filterCFM, filterAuthEvent, filterLen)
                docCryptFilterCount += 1
            Next k

            Dim filterName As String = encryptDictObj.GetPropValue("/Filter", "", True, False)
            Dim cryptLenStr As String = encryptDictObj.GetPropValue("/Length", "", True, False)
            Dim ownerPasswordStr As String = encryptDictObj.GetPropValue("/O", "", True, False)
            Dim permsStr As String = encryptDictObj.GetPropValue("/P", "", True, False)
            Dim rValueStr As String = encryptDictObj.GetPropValue("/R", "", True, False)
            Dim userPasswordStr As String = encryptDictObj.GetPropValue("/U", "", True, False)
            Dim vValueStr As String = encryptDictObj.GetPropValue("/V", "", True, False)
            Dim StmF_Str As String = encryptDictObj.GetPropValue("/StmF", "", True, False)
            Dim StrF_Str As String = encryptDictObj.GetPropValue("/StrF", "", True, False)
            Dim encryptMetadataStr As String = encryptDictObj.GetPropValue("/EncryptMetadata", "true", True, False)
            ' /EncryptMetadata counts as false only when present with a value other than "true".
            Dim encryptMetadata As Boolean = _
                    (encryptMetadataStr = "true")
            ' /StmF and /StrF are matched by exact name. Without a match, the index keeps the
            ' value it already had before this loop.
            For k = 0 To docCryptFilterCount - 1
                If docCryptFilters(k).Name = StmF_Str Then
                    docCryptFilterIdx_StmF = k
                End If
                If docCryptFilters(k).Name = StrF_Str Then
                    docCryptFilterIdx_StrF = k
                End If
            Next k


            Dim oePropStr As String = encryptDictObj.GetPropValue("/OE", "", True, False)
            Dim uePropStr As String = encryptDictObj.GetPropValue("/UE", "", True, False)
            Dim permsPropStr As String = encryptDictObj.GetPropValue("/Perms", "", True, False)

            'PDF Ref 1.5 3.22 (pg 73)
            ownerPasswordStr = PDFstr_PDFstringToString(ownerPasswordStr)
            ' O, U, OE, UE and Perms are turned from PDF string syntax into raw byte characters,
            ' since the key algorithms work on the bytes.
            userPasswordStr = PDFstr_PDFstringToString(userPasswordStr)

            oePropStr = PDFstr_PDFstringToString(oePropStr)
            uePropStr = PDFstr_PDFstringToString(uePropStr)
            permsPropStr = PDFstr_PDFstringToString(permsPropStr)

            '20230701AM
            Me.objEncryptDictRef = encryptDictRef
            Me.objEncryptOpenPassword = openPassword
            Me.objEncryptMetadata = encryptMetadata
            Me.objEncryptOwnerKey = ownerPasswordStr
            Me.objEncryptUserKey = userPasswordStr
            Me.objEncryptOwnerKeyE = oePropStr
            Me.objEncryptUserKeyE = uePropStr

            ' Val turns a missing /P, /R, /Length or /V into 0. The key comes from the open
            ' password together with O, U, OE and UE, following whichever algorithm R selects.
            Me.objEncryptDocKey = PDFstr_Crypt_GetDocKeyFromPassword(Me.objEncryptOpenPassword,
                                 ownerPasswordStr, userPasswordStr, _
                                 Val(permsStr), docIDparseStr, Val(rValueStr), encryptMetadata, Val(cryptLenStr), Val(vValueStr), _
                                 oePropStr, uePropStr)
            '20230701AM
            Dim streamCFM As String = ""
            ' Streams and strings may use different filters, so each type is derived separately
            ' from the shared Length, V and R plus the CFM of its own filter.
            If docCryptFilterIdx_StmF > -1 Then streamCFM = docCryptFilters(docCryptFilterIdx_StmF).CFM
            Dim str_EncType As PDFencryptionType = _
                PDFstr_Crypt_GetPDFobjEncryptionType(Val(cryptLenStr), Val(vValueStr), Val(rValueStr), streamCFM)

            Dim stringCFM As String = ""
            If docCryptFilterIdx_StrF > -1 Then stringCFM = docCryptFilters(docCryptFilterIdx_StrF).CFM
            Dim strings_EncType As PDFencryptionType = _
                PDFstr_Crypt_GetPDFobjEncryptionType(Val(cryptLenStr), Val(vValueStr), Val(rValueStr), stringCFM)

            Me.docEncryptionType_Streams = str_EncType
            Me.docEncryptionType_Strings = strings_EncType

            Dim encryptDictObjID As Integer = 0
            Dim encryptDictObjGen As UInt16 = 0
            ' The dictionary is parsed again here and stored as objEncryptDictObj. For a
            ' reference, the table is scanned until the first ID and generation match.
            Dim refIsPDFobjRef As Boolean = PDFstr_ParseObjectRef(encryptDictRef, encryptDictObjID, encryptDictObjGen)
            If refIsPDFobjRef = False Then
                'If it's not a ZZZ ZZZ R object ref, treat it as a dict
                Me.objEncryptDictObj = New PDFobj_Dict(inpDoc, 0, 0, "",
                                       -1, -1, -1, -1,
                                       encryptDictRef)

            Else
                'If it is an OBJECT REFERENCE, we need to now retrieve the ACTUAL OBJECT (Fixes 109231-746.afp)
                Dim n As Integer
                ' This scan runs over the full tempObjIDs length rather than tempObjCount, and
                ' stops at the first match.
                For n = 0 To tempObjIDs.Length - 1
                    If tempObjIDs(n) = encryptDictObjID AndAlso tempObjGens(n) = encryptDictObjGen Then
                        Dim realEncryptObjStr As String = inpDoc.PDFreadFile_GetEntireObjectHeader(pdfFileName, tempObjOffsets(n), False, fNum, Nothing)
                        Dim realEncryptDictObj As New PDFobj_Dict(inpDoc, 0, 0, "",
                                           -1, -1, -1, -1, realEncryptObjStr)
                        Me.objEncryptDictObj = realEncryptDictObj
                        Exit For
                    End If
                Next n
            End If

            ' The checks below reread R, P, V, Length, EncryptMetadata, O, U and Perms from the
            ' stored dictionary. Here Length defaults to 40 when absent, unlike the key derivation
            ' above where a missing Length became 0.
            Dim str_R As Integer = Val(Me.objEncryptDictObj.GetPropValue("/R", "", False, False))
            Dim str_P As Integer = Val(Me.objEncryptDictObj.GetPropValue("/P", "", False, False))
            Dim str_V As Integer = Val(Me.objEncryptDictObj.GetPropValue("/V", "", False, False))
            Dim str_Length As Integer = Val(Me.objEncryptDictObj.GetPropValue("/Length", "40", False, False))
            Dim str_EncryptMetadata As Boolean = (Me.objEncryptDictObj.GetPropValue("/EncryptMetadata", "true", False, False) = "true")
            Dim str_O As String = Me.objEncryptDictObj.GetPropValue("/O", "", False, False)
            str_O = PDFstr_PDFstringToString(str_O)
            Dim str_U As String = Me.objEncryptDictObj.GetPropValue("/U", "", False, False)
            str_U = PDFstr_PDFstringToString(str_U)
            Dim str_Perms As String = Me.objEncryptDictObj.GetPropValue("/Perms", "", False, False)
            str_Perms = PDFstr_PDFstringToString(str_Perms)

            ' The password is tried as owner password first, and the user-password check runs only
            ' if that fails, so either password opens the file.
            Dim validPassword As Boolean = PDFstr_Crypt_ValidateOwnerPassword(Me.objEncryptOpenPassword,
                str_O, str_P, docIDparseStr, str_R, str_EncryptMetadata, str_Length, str_U, str_V)
            If validPassword = False Then
                validPassword = PDFstr_Crypt_ValidateUserPassword(Me.objEncryptOpenPassword,
                   str_O, str_P, docIDparseStr, str_R, str_EncryptMetadata, str_Length, str_U, str_V)
            End If


            ' When the file has /Perms and a key was derived, Perms must also decrypt to a match
            ' for P and EncryptMetadata, or the password counts as wrong. A key of one character
            ' or less skips this check.
            If str_Perms <> "" AndAlso Me.objEncryptDocKey.Length > 1 Then
                Dim permsValid As Boolean = PDFstr_Crypt_Alg3pt13_ValidatePerms(Me.objEncryptDocKey, str_Perms, str_P, str_EncryptMetadata)
                If permsValid = False Then
                    validPassword = False
                End If
            End If

            If validPassword = True Then
                Return
            Else
                ' The caller's file number is closed before the throw, so the caller must not go
                ' on reading from fNum after catching this exception.
                FileNum_Close(fNum)

                Throw New PDFobj_PasswordException(inpDoc, "Incorrect password.")
            End If
        End Sub

    End Class


#Region " PDF_Document Object."
    Partial Public Class PDFobj_Document
        Implements IDisposable

        ''' <summary>
        ''' Options that control how the document is saved.
        ''' </summary>
        Public SaveOptions As New DocSaveOptions

        ''' <summary>
        ''' Encryption settings read from the opened file, or Nothing for a new document.
        ''' </summary>
        Public inputDecryptioninfo As DocEncryptionInfo = Nothing
        ''' <summary>
        ''' Encryption applied on save. It starts as None, holding no keys or filters.
        ''' </summary>
        Protected Friend outputEncryptionInfo As New DocEncryptionInfo(PDFencryptionType.None)



        ''' <summary>
        ''' Every object of the document, keyed by its objKeyStr so that lookups can rebuild the key
        ''' from an ID and generation.
        ''' </summary>
        Protected Friend InternalObjects As New SortedList(Of String, PDFobj_Object)
        ''' <summary>
        ''' Object IDs handed out but not yet added to InternalObjects. Adding an object through the
        ''' helpers below drops its ID from this list.
        ''' </summary>
        Protected Friend ReservedObjIDs As New SortedList(Of Integer, Integer)

        Private inputPDFversion As Double = 1.5
        Private objCatalog_ID As Integer = 0
        Private objCatalog_Gen As UInt16 = 0
        Protected Friend objInfo As PDFobj_Dict = Nothing

        Private docPageList As List(Of PDFobj_Page)

        'PageTreeBalancer Block: Start
        Private Const PDFwrite_PageTreeBalancer_MaxLeafsPerBranch As Integer = 20
        ''' <summary>
        ''' Starts at the 20-leaf limit per page-tree branch.
        ''' </summary>
        Private PDFwrite_PageTreeBalancer_CurrLeafsPerBranch As Integer = PDFwrite_PageTreeBalancer_MaxLeafsPerBranch
        'PageTreeBalancer Block: End


        Private docDiskFileNumber As Int64 = 0
        Private docDiskFileName As String = ""

        Private tempDiskFileNumber As Int64 = 0
        Private tempDiskFileName As String = ""

        Private Mem_ConsumedByObjects As Int64 = 0

        ''' <summary>
        ''' Count of edited objects held in memory. IncrementNumEditedObjsInRAM raises it with
        ''' Interlocked and flushes to the temp file when it passes the limit.
        ''' </summary>
        Protected Friend numEditedObjectsInRAM As Integer = 0

        Protected Friend docIsOpening As Boolean = False
        Protected Friend docIsSaving As Boolean = False

        Protected Friend docFileSyncObj As New PDFobj_FileSyncObj

        Private disposedValue As Boolean


        ''' <summary>
        ''' Releases a reserved object ID that will not be used. An ID that is not reserved is
        ''' ignored.
        ''' </summary>
        Protected Friend Sub ArrayPDFobjSorted_UnReserveObjID(ByVal objID As Integer)

            ' Both locks are taken in the same order as in the add and find helpers, so these
            ' methods cannot deadlock with one another.
            SyncLock Me.InternalObjects
                SyncLock Me.ReservedObjIDs
                    Dim k As Integer = -1
                    k = ReservedObjIDs.IndexOfKey(objID)
                    If k <> -1 Then
                        'Present, so strip it out
                        Me.ReservedObjIDs.Remove(objID)
                    End If

                End SyncLock
            End SyncLock
        End Sub

        ''' <summary>
        ''' Adds a list of objects keyed by objKeyStr and sets dstItemCount to the resulting size.
        ''' Only InternalObjects is locked. Any other list is assumed to belong to the caller alone.
        ''' </summary>
        Protected Friend Sub ArrayPDFobjSORTED_AddRange(ByVal dstArray As SortedList(Of String, PDFobj_Object), ByRef dstItemCount As Integer, ByVal itemsToAdd As List(Of PDFobj_Object), Optional ByVal dropItemIfAlreadyPresent As Boolean = False)

            ' With dropItemIfAlreadyPresent False, a duplicate key reaches SortedList.Add, which
            ' throws.
            If dstArray IsNot Me.InternalObjects Then
                'If we are not writing to the internal array, no locks are needed
                Dim m As Integer
                For m = 0 To itemsToAdd.Count - 1
                    Dim kStr As String = itemsToAdd(m).objKeyStr
                    Dim idx As Integer = -1
                    If dropItemIfAlreadyPresent = True Then
                        idx = dstArray.IndexOfKey(kStr)
                    End If
                    If idx = -1 Then
                        dstArray.Add(kStr, itemsToAdd(m))
                    End If

                Next m

                dstItemCount = dstArray.Count

            Else
                'If we are writing to the internal array, we DO need to use locks and need to update the ReservedObjIDs too
                SyncLock Me.InternalObjects
                    SyncLock Me.ReservedObjIDs
                        'Try adding a lock to make sure it's thread-safe
                        Dim m As Integer
                        For m = 0 To itemsToAdd.Count - 1
                            Dim kStr As String = itemsToAdd(m).objKeyStr
                            ' The reserved ID is released for every item, including one that is
                            ' then dropped as a duplicate.
                            Me.ReservedObjIDs.Remove(itemsToAdd(m).objID)

                            Dim idx As Integer = -1
                            If dropItemIfAlreadyPresent = True Then
                                idx = dstArray.IndexOfKey(kStr)
                            End If
                            If idx = -1 Then
                                dstArray.Add(kStr, itemsToAdd(m))
                            End If

                        Next m

                        dstItemCount = dstArray.Count
                    End SyncLock
                End SyncLock
            End If
        End Sub
        ''' <summary>
        ''' Adds one object keyed by objKeyStr. If it is dropped as a duplicate, dstItemCount is
        ''' left unchanged.
        ''' </summary>
        Protected Friend Sub ArrayPDFobjSORTED_AddItem(ByVal dstArray As SortedList(Of String, PDFobj_Object), ByRef dstItemCount As Integer, ByVal itemToAdd As PDFobj_Object, Optional ByVal dropItemIfAlreadyPresent As Boolean = False)

            Dim kStr As String = itemToAdd.objKeyStr

            If dstArray IsNot Me.InternalObjects Then
                'If we are NOT writing to the internal array, we do not need to do any of this other stuff

                If dropItemIfAlreadyPresent = True Then
                    Dim idx As Integer = dstArray.IndexOfKey(kStr)
                    If idx <> -1 Then Exit Sub
                End If
                dstArray.Add(kStr, itemToAdd)
                dstItemCount = dstArray.Count
            Else
                'Are we are writing to the internal object array?   Then do this

                SyncLock Me.InternalObjects
                    SyncLock Me.ReservedObjIDs
                        'Try adding a lock to make sure it's thread-safe
                        Me.ReservedObjIDs.Remove(itemToAdd.objID)
                        ' The reservation for the item's ID is already gone at this point, even
                        ' when the item is then dropped as a duplicate.
                        If dropItemIfAlreadyPresent = True Then
                            Dim idx As Integer = dstArray.IndexOfKey(kStr)
                            ' Exit Sub inside SyncLock still releases both locks on the way out.
                            If idx <> -1 Then Exit Sub
                        End If
                        dstArray.Add(kStr, itemToAdd)

                        dstItemCount = dstArray.Count

                    End SyncLock
                End SyncLock

            End If

        End Sub
        ''' <summary>
        ''' Looks up an object by ID and generation. A generation of -1 probes generations 0, 1, 2
        ''' and so on, and stops at the first missing one. With generations 0 and 1 present and 2
        ''' absent, generation 1 is returned. With no generation 0, the result is Nothing.
        ''' </summary>
        Protected Friend Function ArrayPDFobjSORTED_FindItem(ByVal objArray As SortedList(Of String, PDFobj_Object), ByVal findObjID As Integer, ByVal findObjGen As Integer) As PDFobj_Object
            '   Search the PDFdoc.InternalObjects() SORTED list of items for a
            '   Particular ID and GEN match and return a reference to the structure
            Dim fnd As PDFobj_Object = Nothing
            Dim keyIsPresent As Boolean = False

            If findObjID < 1 Then
                findObjID = findObjID
            End If

            If objArray IsNot Me.InternalObjects Then

                ' Lists other than InternalObjects are searched without locking.
                If findObjGen = -1 Then
                    'Special case if findGen==-1   Return the first generation found
                    Dim d As PDFobj_Object = Nothing
                    Dim keyStr As String = ""
                    Dim m As Integer
                    ' The probe runs through generation 65534 at most, the highest value tried in
                    ' a generation range stored as UInt16 elsewhere.
                    For m = 0 To 65534
                        keyStr = ArrayPDFobjSORTED_CombineIDandGen(findObjID, m)
                        keyIsPresent = objArray.TryGetValue(keyStr, d)
                        If keyIsPresent = True Then
                            fnd = d
                        Else
                            Exit For
                        End If
                    Next m
                Else
                    ' An exact lookup returns Nothing when the key is absent, because TryGetValue
                    ' leaves fnd at Nothing.
                    Dim keyStr As String = ArrayPDFobjSORTED_CombineIDandGen(findObjID, findObjGen)
                    keyIsPresent = objArray.TryGetValue(keyStr, fnd)
                End If
            Else
                ' InternalObjects is searched under both locks so that adds from other threads
                ' cannot change it during the lookup.
                SyncLock Me.InternalObjects
                    SyncLock Me.ReservedObjIDs
                        'Try adding a lock to make sure it's thread-safe

                        If findObjGen = -1 Then
                            'Special case if findGen==-1   Return the first generation found
                            Dim d As PDFobj_Object = Nothing
                            Dim keyStr As String = ""
                            Dim m As Integer
                            For m = 0 To 65534
                                keyStr = ArrayPDFobjSORTED_CombineIDandGen(findObjID, m)
                                keyIsPresent = objArray.TryGetValue(keyStr, d)
                                If keyIsPresent = True Then
                                    fnd = d
                                Else
                                    Exit For
                                End If
                            Next m
                        Else
                            Dim keyStr As String = ArrayPDFobjSORTED_CombineIDandGen(findObjID, findObjGen)
                            keyIsPresent = objArray.TryGetValue(keyStr, fnd)

                        End If
                    End SyncLock
                End SyncLock
            End If


            Return fnd
        End Function


        ''' <summary>
        ''' Closes the document on the first call whether disposing is True or False. disposedValue
        ''' makes any later call do nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If

                Me.Close()  'Close out the document

            End If
            Me.disposedValue = True
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            '
            '   PDFobj_Document:: Dispose()
            '
            ' This code added by Visual Basic to correctly implement the disposable pattern.
            Me.Dispose(True)
        End Sub

        ''' <summary>
        ''' Counts one more edited object in memory. Once the count passes
        ''' PDFobj_MaxEditedObjectsInRAM, each further call writes the edited objects to the temp
        ''' file.
        ''' </summary>
        Protected Friend Sub IncrementNumEditedObjsInRAM()
            '
            '
            Interlocked.Increment(Me.numEditedObjectsInRAM)
            '   We are using a lazy formula for this...
            '
            If Me.numEditedObjectsInRAM > PDFobj_MaxEditedObjectsInRAM Then
                ' The count is read after the atomic increment, so two threads may both see it
                ' above the limit and both trigger a save.
                SaveEditedObjectsToTempFile()
            End If

        End Sub


        ''' <summary>
        ''' Creates an empty document with a catalog, an empty page tree and an info dictionary
        ''' carrying /Producer. It then opens a new temp file for output.
        ''' </summary>
        Public Sub New()
            ' Close runs first and InternalObjects is cleared, so the IDs that follow are
            ' allocated against an empty object table.
            Me.Close()
            Me.InternalObjects.Clear()
            'Add the initial catalog and document pages dictionaries
            Dim newDocCatalogObjID As Integer = GetNextAvailableID()
            ' The catalog text refers to its pages as object 2 generation 0. It points to the
            ' pages dictionary created next only if GetNextAvailableID returns 2 for that call.
            Dim docCatalogObj As New PDFobj_Dict(Me, newDocCatalogObjID, 0, _
                                                 "", -1, -1, -1, -1, _
                                                 "<</Type/Catalog/Pages 2 0 R>>")
            Me.objCatalog_ID = docCatalogObj.objID
            Me.objCatalog_Gen = docCatalogObj.objGen
            Me.ArrayPDFobjSORTED_AddItem(Me.InternalObjects, 0, docCatalogObj, False)

            ' The pages dictionary starts with no kids and a count of 0. Adding each item to
            ' InternalObjects releases the reservation of its ID.
            Dim newDocPagesObjID As Integer = GetNextAvailableID()
            Dim docPagesObj As New PDFobj_Dict(Me, newDocPagesObjID, 0, _
                                                 "", -1, -1, -1, -1, _
                                                 "<</Type/Pages/Kids[ ]/Count 0>>")
            Me.ArrayPDFobjSORTED_AddItem(Me.InternalObjects, 0, docPagesObj, False)

            'Add a "producer" header also
            Dim propNameStrings(0) As String
            propNameStrings(0) = "/Producer"
            Dim propValueStrings(0) As String
            propValueStrings(0) = "EvbeVio"
            Dim newDocInfoObjID As Integer = GetNextAvailableID()
            ' The info text is built with ID 3 and generation 0 and no object framing. The object
            ' itself is stored under newDocInfoObjID.
            Dim docInfoString As String = PDFstr_BuildObject_DocInfo(3, 0, propNameStrings, propValueStrings, False)
            Dim docInfoObj As New PDFobj_Dict(Me, newDocInfoObjID, 0, _
                                                "", -1, -1, -1, -1, _
                                                docInfoString)
            Me.objInfo = docInfoObj

            Me.ArrayPDFobjSORTED_AddItem(Me.InternalObjects, 0, docInfoObj, False)

            Me.docPageList = New List(Of PDFobj_Page)

            Me.docDiskFileName = ""
            Me.docDiskFileNumber = 0
            ' Edited objects are written to this temp file once too many are held in memory.
            Me.tempDiskFileName = TempFile_GetTempFile()
            FileNum_OpenOUTPUT(Me.tempDiskFileName, Me.tempDiskFileNumber)
        End Sub


    End Class
#End Region ' PDFobj_Document


End Module
