Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Ink
Imports System.Windows.Annotations
Imports System.Windows.Automation


Partial Public Module modPDFobj


    Public Partial Class PDFobj_Dict
        Inherits PDFobj_Object


        Public Function GetStreamBytes_AsBitmapImage() As BitmapSource
            Call PDFobj_LoadIntoRAM()
            Dim thisObj As PDFobj_Dict = Me

            Dim outBytes() As Byte = {0}
            Dim outByteCount As Integer
            Dim streamBytes() As Byte = {0}

            Dim streamWasDecoded As Boolean = thisObj.GetStreamBytes_Decoded(outBytes)
            Dim sLen As Integer = Val(thisObj.GetPropValue("/Length", "", True, False))
            Dim cMode As String = thisObj.GetPropValue("/ColorSpace", "", True, False)
            If (cMode = "") Then cMode = thisObj.GetPropValue("/CS", "", True, False)

            Dim sWidth As Integer = Val(thisObj.GetPropValue("/Width", "", True, False))
            If (sWidth = 0) Then sWidth = Val(thisObj.GetPropValue("/W", "", True, False))

            Dim sHeight As Integer = Val(thisObj.GetPropValue("/Height", "", True, False))
            If (sHeight = 0) Then sHeight = Val(thisObj.GetPropValue("/H", "", True, False))

            Dim filterId As String = thisObj.GetPropValue("/Filter", "", True, False)
            If (filterId = "") Then filterId = thisObj.GetPropValue("/F", "", True, False)
            Dim decodeParms As String = thisObj.GetPropValue("/DecodeParms", "", True, False)
            Dim decodeParms_Abbrev As String = thisObj.GetPropValue("/DP", "", True, False)
            If (decodeParms_Abbrev <> "" And decodeParms = "") Then decodeParms = decodeParms_Abbrev

            Dim bitsPerPixel As Integer = Val(thisObj.GetPropValue("/BitsPerComponent", "", True, False))
            If (bitsPerPixel = 0) Then bitsPerPixel = Val(thisObj.GetPropValue("/BPC", "", True, False))
            Dim valDecode As String = thisObj.GetPropValue("/Decode", "", True, False)
            Dim valDecode_Abbrev As String = thisObj.GetPropValue("/D", "[0 1 0 1 0 1 0 1]", True, False)
            If (valDecode = "") Then valDecode = valDecode_Abbrev

            Dim bitmapImage As BitmapSource = Nothing
            If (sWidth <= 0 OrElse sHeight < 0) Then
                Return Nothing
            Else
                Call thisObj.GetStreamBytes_Encoded(streamBytes)
                Dim temp_pixelBits As Integer
                Dim temp_byesPerRow As Integer
                Dim temp_pixFormat As System.Windows.Media.PixelFormat
                Select Case streamWasDecoded
                    Case True
                        temp_pixelBits = 0
                        temp_byesPerRow = sWidth
                        temp_pixFormat = System.Windows.Media.PixelFormats.Cmyk32
                        Select Case cMode
                            Case "/DeviceRGB", "/RGB"
                                temp_byesPerRow = sWidth * 3
                                If ((temp_byesPerRow Mod 4) <> 0) Then
                                    temp_byesPerRow += (4 - (temp_byesPerRow Mod 4))
                                End If
                                temp_pixelBits = 24
                                temp_pixFormat = System.Windows.Media.PixelFormats.Rgb24
                            Case "/DeviceCMYK", "/CMYK"
                                temp_pixelBits = 32
                                temp_pixFormat = System.Windows.Media.PixelFormats.Cmyk32
                            Case "/DeviceGray", "/G"
                                temp_pixelBits = 8
                                temp_pixFormat = System.Windows.Media.PixelFormats.Gray8
                            Case ""
                                temp_pixelBits = 1
                                temp_pixFormat = System.Windows.Media.PixelFormats.BlackWhite
                            Case Else
                                Dim cModeorig As String = cMode
                                If (PDFobjFunctions.PDFstr_IsArray(cModeorig)) Then
                                    Dim cMode_PartsArr() As String = {""}
                                    Dim cMode_PartsArr_Count As Integer = 0
                                    Call PDFobjFunctions.PDFstr_SeparateArray(cModeorig, cMode_PartsArr, cMode_PartsArr_Count)

                                    If (cMode_PartsArr_Count >= 4 AndAlso cMode_PartsArr.Length >= 4 AndAlso (cMode_PartsArr(0) = "/Indexed" Or cMode_PartsArr(0) = "/I")) Then
                                        ' Custom color palette
                                        Dim cMode_Lookup_Type As String = cMode_PartsArr(0)
                                        Dim cMode_Lookup_Base As String = cMode_PartsArr(1)
                                        Dim cMode_Lookup_HiVal As Integer = Val(cMode_PartsArr(2))
                                        Dim cMode_Lookup_ColorsPerEntry As Integer

                                        Dim cMode_Lookup_Table_AsBytes() As Byte = {0}
                                        If (PDFobjFunctions.PDFstr_IsString(cMode_PartsArr(3))) Then
                                            Dim lkupTable_str As String = PDFobjFunctions.PDFstr_PDFstringToString(cMode_PartsArr(3))
                                            Dim tempStrLen As Integer = lkupTable_str.Length
                                            Dim tempStrPos As Integer = 0
                                            Call PDFobjFunctions.PDFstream_ArrayB_FromString(lkupTable_str, cMode_Lookup_Table_AsBytes, tempStrPos)
                                        ElseIf (cMode_PartsArr_Count >= 6) Then
                                            If (cMode_PartsArr(5) = "R") Then
                                                Dim t_objID As Integer = Val(cMode_PartsArr(3))
                                                Dim t_objGen As Integer = Val(cMode_PartsArr(4))
                                                Dim t_obj As PDFobj_Object = objDocContainer.FindObject_ByIDandGen(t_objID, t_objGen)
                                                Dim t_objDic As PDFobj_Dict = t_obj
                                                Call t_objDic.GetStreamBytes_Decoded(cMode_Lookup_Table_AsBytes)
                                            End If
                                        End If

                                        cMode_Lookup_ColorsPerEntry = 0
                                        Select Case cMode_Lookup_Base
                                            Case "/DeviceGray", "/G"
                                                cMode_Lookup_ColorsPerEntry = 8
                                                temp_pixFormat = System.Windows.Media.PixelFormats.Gray8
                                                ' Index value 0 looks up the gray value 0, index 1 looks up the value 1
                                                ' [0..255] --> black..white
                                            Case "/DeviceRGB", "/RGB"
                                                cMode_Lookup_ColorsPerEntry = 24
                                                temp_pixFormat = System.Windows.Media.PixelFormats.Rgb24
                                            Case "/DeviceCMYK", "/CMYK"
                                                cMode_Lookup_ColorsPerEntry = 32
                                                temp_pixFormat = System.Windows.Media.PixelFormats.Cmyk32
                                        End Select
                                        If (cMode_Lookup_ColorsPerEntry <> 0) Then
                                            Call modFileAPI.ArrayB_IndexedColorsToRasterBytes(outBytes, sWidth, sHeight, cMode_Lookup_ColorsPerEntry, cMode_Lookup_Table_AsBytes)
                                            cMode = cMode_Lookup_Base
                                        End If
                                    End If

                                End If
                        End Select
                        bitmapImage = modWPFimaging.BitmapImage_FromPixelBytes(outBytes, sWidth, sHeight, temp_pixFormat, 96, 96, True)
                    Case False
                        ' not a bitmap, so attempt straight conversion
                        Select Case filterId
                            Case "/DCTDecode", "[/DCTDecode]", "/DCT"
                                bitmapImage = modWPFimaging.BitmapImage_FromBytes(streamBytes, 0, False)

                            Case "/CCITTFaxDecode", "[/CCITTFaxDecode]", "/CCF"
                                ' CCITT fax images (1-bit monochrome, 0 means black, 1 means white). 
                                ' must provide a parms object 
                                ' https://www.verypdf.com/document/pdf-format-reference/pg_0114.htm

                                ' TableX-->Optionaloptional parameters specifying predictor characteristics. 
                                ' These parameters are used only if the Predictor item (see Table 3.7) is present in the LZWDecode or FlateDecode filter parameter dictionary, and if the Predictor value is greater than 2. The DecodeParms entry, if present, is a dictionary whose entries correspond to filter-specific parameter 
                                '/K -1, 0, or a value greater than 0. Details of Fax decoding in subsectionDetails of the algorithm  are discussed in CCITT reference Recommendation T.4 [ CCITT 83]and CCITT reference Recommendation T.6[CCITT 84].The following discussion gives a brief description of some of the coding and filtering terminology found in the references.A positive value indicates Group 3 two-dimensional (2-D) encoding,in which a single line is coded using only the previous line as a reference, with the whole set of lines being coded as a group. Negative value, 1-D ,Default value: 0. 
                                '/BlackIs1 Boolean,  If true, 1-bits in the decoded output are to be interpreted as black and 0-bits as white; if false, the reverse is true. (See implementation note  51  in Appendix H.)Default value: false. 

                                Dim tDict_1 As New PDFobj_Dict(Nothing, 0, 0, "", -1, -1, -1, -1, decodeParms)
                                Dim fax_KvalueStr As String = tDict_1.GetPropValue("/K", "0", False, False)
                                Dim fax_BlackIs1ValueStr As String = tDict_1.GetPropValue("/BlackIs1", "false", False, False)
                                Dim outBytes2() As Byte = {0}

                                Dim tifFileHeaderStartOfByteArray As Integer

                                If (fax_KvalueStr = "-1") Then
                                    ' Group 4 is fastest to decode, smallest in size
                                    ' https://www.verypdf.com/document/pdf-format-reference/pg_0114.htm
                                    Call TIFwrite_WriteImage_1bit_G42D(outBytes2, tifFileHeaderStartOfByteArray, sWidth, sHeight, 96, 96, streamBytes, streamBytes.Length, False, True)
                                ElseIf (fax_KvalueStr = "0") Then
                                    Call TIFwrite_WriteImage_1bit_G3(outBytes2, tifFileHeaderStartOfByteArray, sWidth, sHeight, 96, 96, streamBytes, streamBytes.Length, False, True)
                                Else
                                    ' unknown fax encoding
                                    Call TIFwrite_WriteImage_1bit_G3(outBytes2, tifFileHeaderStartOfByteArray, sWidth, sHeight, 96, 96, streamBytes, streamBytes.Length, True, True)
                                End If

                                streamBytes = outBytes2
                                bitmapImage = modWPFimaging.BitmapImage_FromBytes(streamBytes, 0, False)

                            Case "/JPXDecode", "[/JPXDecode]" ' JPEG 2000
                                ' Requires /DecodeParms with /Width, /Height, /BitsPerComponent, /ColorSpace

                            Case "/JBIG2Decode", "[/JBIG2Decode]"
                                ' Requires /DecodeParms with /Width, /Height, /BitsPerComponent
                                ' see PDF refefence 1.5, tbl 3.6, pg 104  - 1-bit bitmap images
                                ' See ISO/IEC 14492:2001, especially Annex E

                        End Select
                End Select
            End If


            ' The color mode RGB, uses three values for red, blue, and green
            ' The color mode CMYK, uses 4 values for cyan, magenta, yellow and black "K"
            ' The color mode GRAY uses just the K value to determine if the pixel should be dark. 

            If (cMode = "/DeviceCMYK" Or cMode = "/CMYK") Then
                If (InStr(1, filterId, "/DCT") <> 0) Then
                    ' Invert all colors if the inputs have been inverted
                    Dim filInvertArr() As String = {""}
                    Dim filInvertArrCount As Integer = 0
                    Call PDFobjFunctions.PDFstr_SeparateArray(valDecode, filInvertArr, filInvertArrCount)
                    Dim filInvertArr_C As Boolean = False
                    Dim filInvertArr_M As Boolean = False
                    Dim filInvertArr_Y As Boolean = False
                    Dim filInvertArr_K As Boolean = False
                    If (filInvertArrCount > 1 AndAlso Val(filInvertArr(0)) = 0) Then filInvertArr_C = True
                    If (filInvertArrCount > 3 AndAlso Val(filInvertArr(2)) = 0) Then filInvertArr_M = True
                    If (filInvertArrCount > 5 AndAlso Val(filInvertArr(4)) = 0) Then filInvertArr_Y = True
                    If (filInvertArrCount > 7 AndAlso Val(filInvertArr(6)) = 0) Then filInvertArr_K = True
                    If (filInvertArr_C = True Or filInvertArr_M = True Or filInvertArr_Y = True Or filInvertArr_K = True) Then
                        ' invert CMYK colors in the bitmap if the input was inverted
                        bitmapImage = BitmapImage_InvertColorChannels(bitmapImage, filInvertArr_C, filInvertArr_M, filInvertArr_Y, filInvertArr_K)
                    End If
                End If
            End If


            Call DecryptAndCompress() ' Once the decrypt keys are removed, we should enable compression on streams)

            Return bitmapImage

        End Function
        Public Function BitmapImage_InvertColorChannels(bitmapImage As BitmapSource, Optional invChannel1 As Boolean = False, Optional invChannel2 As Boolean = False, Optional invChannel3 As Boolean = False, Optional invChannel4 As Boolean = False) As BitmapSource
            Dim bitmapBytes() As Byte = {0}
            Dim bitmapBytesIdx As Integer = 0
            Call modWPFimaging.BitmapImage2PixelBytes(bitmapImage, bitmapBytes, bitmapBytesIdx)
            Dim bpp As Integer = bitmapImage.Format.BitsPerPixel \ 8
            Dim k As Integer
            Dim inverChannel As Integer
            If (invChannel1 = True) Then
                inverChannel = 0
                For k = 0 To bitmapBytes.Length - 1 Step bpp
                    bitmapBytes(k) = 255 - bitmapBytes(k)
                Next
            End If
            If (invChannel2 = True) Then
                inverChannel = 1
                For k = inverChannel To bitmapBytes.Length - 1 Step bpp
                    bitmapBytes(k) = 255 - bitmapBytes(k)
                Next
            End If
            If (invChannel3 = True) Then
                inverChannel = 2
                For k = inverChannel To bitmapBytes.Length - 1 Step bpp
                    bitmapBytes(k) = 255 - bitmapBytes(k)
                Next
            End If
            If (invChannel4 = True) Then
                inverChannel = 3
                For k = inverChannel To bitmapBytes.Length - 1 Step bpp
                    bitmapBytes(k) = 255 - bitmapBytes(k)
                Next
            End If
            Dim newbitmapImage As BitmapSource
            newbitmapImage = modWPFimaging.BitmapImage_FromPixelBytes(bitmapBytes, bitmapImage.PixelWidth, bitmapImage.PixelHeight, bitmapImage.Format, CInt(bitmapImage.DpiX), CInt(bitmapImage.DpiY), True)
            Return newbitmapImage
        End Function


        Public Function GetStreamBytes_Decoded(ByRef outBytes() As Byte) As Boolean

            ' Convert encoded stream bytes into unencoded bytes
            Call PDFobj_LoadIntoRAM()
            Call PopulateEncodedStream()
            If (IsNothing(encodedStreamBytes)) OrElse (encodedStreamBytes.Length) < 1 Then
            End If
            Dim eStreamBytes() As Byte = {0}
            Call GetStreamBytes_Encoded(eStreamBytes)

            ' see PDFspec 1.6, Table 3.4
            Dim filterId As String = GetPropValue("/Filter", "", True, False)
            Dim filterId_Abbrev As String = GetPropValue("/F", "", True, False)
            If (filterId = "" And filterId_Abbrev <> "") Then filterId = filterId_Abbrev

            Dim decodeParms As String = GetPropValue("/DecodeParms", "", True, False)
            Dim decodeParms_Abbrev As String = GetPropValue("/DP", "", True, False)
            If (decodeParms = "" And decodeParms_Abbrev <> "") Then decodeParms = decodeParms_Abbrev

            Dim doCompressStream As Boolean = True

            If (filterId = "" AndAlso objDocContainer.IsInputEncrypted = False) Then
                ' no filters for this object
                ReDim outBytes(0 To encodedStreamBytes.Length - 1)
                Call Array.Copy(encodedStreamBytes, 0, outBytes, 0, outBytes.Length)
                GetStreamBytes_Decoded = True
                Exit Function
            End If



            Dim decodeResult As Boolean = objDocContainer.PDFstream_DecodeBytes(filterId, decodeParms, eStreamBytes, outBytes, Me, doCompressStream)
            ' repair any callers use of encodedstreambytes
            If (doCompressStream = True AndAlso decodeResult = False) Then
                ReDim encodedStreamBytes(0 To eStreamBytes.Length - 1)
                Call Array.Copy(eStreamBytes, 0, encodedStreamBytes, 0, eStreamBytes.Length)

                Call SetPropValue("/Filter", filterId)
                Call SetPropValue("/DecodeParms", decodeParms)
                Call SetPropValue("/Length", eStreamBytes.Length)
                Call MarkObjectAsEdited()
            End If
            If (decodeResult = True) Then
                ' update appropriate obj dictionary property values in RAM

                ' assume the object is being read or refrenced (because it has been decrypted, uncompressed and read) then we further assume it can be compressed. 
                If (objType = "/ObjStm") Then
                    ' If the stream is for an object stream, convert to an entry object, set the compress flag so it can be re-added to an object stream, or be removed from an encrypted file and written uncompressed.

                End If
            Else

            End If

            GetStreamBytes_Decoded = decodeResult

        End Function

        Public Function Resources_GetFreeResourceRefName(Optional newObj As PDFobj_Object = Nothing) As String
            ' use the " 8 0 R" from newObj to find the ObjRefName from the /Resources, or "" if not listed
            ' this method assumes the relevant object is present

            Dim tResDictStr As String = GetPropValue("/Resources", "", True, False) ' this can get pretty big

            If (Not IsNothing(newObj)) Then
                If (newObj.objID > 0) Then
                    Dim tGetObjRef As String = " " & newObj.objID & " " & CStr(newObj.objGen) & " R"
                    Dim tResIDidx1 As Integer = InStr(tResDictStr, tGetObjRef)
                    If (tResIDidx1 > 0) Then
                        ' We have a match, so we can find a PDF name in front of the " 8 0 R" string

                        Dim tResIDidx2 As Integer = InStrRev(tResDictStr, "/", tResIDidx1)
                        If (tResIDidx2 > 0) Then
                            tResIDidx2 += 1
                            Dim tRefExisting As String = Mid(tResDictStr, tResIDidx2, tResIDidx1 - tResIDidx2)
                            Resources_GetFreeResourceRefName = tRefExisting
                            Exit Function
                        End If
                    End If
                End If
            End If

            ' If we get here, we must create a new objRef name.
            Dim objRefNameChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
            Dim objRefNameLen As Integer = 8 ' 7 characters plus "/"
            Dim parsePos As String = " "
            Dim objRefName As String = ""

            Do
                objRefName = objRefNameChars.Chars(PDFobj_Rand.Next(0, 25))

                Dim objRefIdxLoop As Integer
                For objRefIdxLoop = 0 To objRefNameLen - 2
                    objRefName = objRefName & objRefNameChars.Chars((PDFobj_Rand.Next(0, 35)))
                Next
                Dim resNameIdx As Integer = InStr(tResDictStr, "/" & objRefName & parsePos)
                If (resNameIdx = 0) Then
                    ' good, name not found. We are done
                    Exit Do
                End If
            Loop


            ' Make sure the resource name is  not currently being used.
            ' assume xobjRefName matches the label in the xobjRefName array
            Resources_GetFreeResourceRefName = objRefName
        End Function

        Public Function Resources_GetObjectFromRefName(pgResourceType As String, refNameToFind As String) As PDFobj_Object
            Dim resRefNames() As String = {""}
            Dim resRefIDs() As Integer = {0}
            Dim resRefGens() As UShort = {0}
            Dim resRefCount As Integer
            Resources_GetReferences(pgResourceType, resRefNames, resRefIDs, resRefGens, resRefCount)
            Dim resrefNameIdx As Integer

            Dim foundObject As PDFobj_Object = Nothing
            For resrefNameIdx = 0 To resRefNames.Count - 1
                If (resRefNames(resrefNameIdx) = refNameToFind) Then
                    foundObject = objDocContainer.FindObject_ByIDandGen(resRefIDs(resrefNameIdx), resRefGens(resrefNameIdx))
                End If
            Next
            Return foundObject
        End Function
        Public Sub Resources_GetReferences(pgResourceType As String, ByRef retObjRefNames() As String, ByRef retObjRefIDs() As Integer, ByRef retObjRefGens() As UShort, ByRef retRefCount As Integer)
            retRefCount = -1
            If (Left(pgResourceType, 1) <> "/") Then pgResourceType = "/" & pgResourceType
            Dim pgResourcesStr As String = GetPropValue("/Resources", "", True, False)
            ' this can get pretty
            Dim pgResourceDict As New PDFobj_Dict(objDocContainer, 1, 0, "", -1, -1, -1, -1, pgResourcesStr)
            Dim pgResourceTypeResStr As String = pgResourceDict.GetPropValue(pgResourceType, "", True, False)
            ' This typically is huge too
            pgResourceTypeResStr = Replace(pgResourceTypeResStr, "<<", "[")
            pgResourceTypeResStr = Replace(pgResourceTypeResStr, ">>", "]")

            Dim separatedArr() As String = {""}
            Dim separatedArrLen As Integer
            Call PDFobjFunctions.PDFstr_SeparateArray(pgResourceTypeResStr, separatedArr, separatedArrLen)

            retRefCount = separatedArrLen \ 2

            ReDim retObjRefNames(0 To retRefCount - 1)
            ReDim retObjRefIDs(0 To retRefCount - 1)
            ReDim retObjRefGens(0 To retRefCount - 1)

            Dim separatedArrIdx As Integer
            Dim objID As Integer
            Dim objGen As UShort
            For separatedArrIdx = 0 To retRefCount - 1
                retObjRefNames(separatedArrIdx) = separatedArr((separatedArrIdx * 2) + 0)
                Call PDFobjFunctions.PDFstr_ParseObjectRef(separatedArr((separatedArrIdx * 2) + 1), objID, objGen)
                retObjRefIDs(separatedArrIdx) = objID
                retObjRefGens(separatedArrIdx) = objGen
            Next

        End Sub

        Protected Friend Sub Resources_AddResourceRef(xobjID As Integer, xobjGen As UShort, xobjRefName As String, Optional pgResourceType As String = "/XObject")

            If (Left(pgResourceType, 1) <> "/") Then pgResourceType = "/" & pgResourceType
            If (Left(xobjRefName, 1) <> "/") Then xobjRefName = "/" & xobjRefName

            ' add new name to Resources object, The "/Resources << >>" is normally very small


            Dim pgResourcesStr As String = GetPropValue("/Resources", "", True, False) ' this can get pretty big
            Dim pgResourceDict As New PDFobj_Dict(Nothing, 1, 0, "", -1, -1, -1, -1, pgResourcesStr)
            Dim pgResourceTypeResStr As String = pgResourceDict.GetPropValue(pgResourceType, "", True, False) ' This typically is huge too

            If (Left(pgResourceTypeResStr, 2) = "<<") Then
                '/Resources << /Font << >> >>
                pgResourceTypeResStr = "<<" & xobjRefName & " " & xobjID & " " & CStr(xobjGen) & " R" & Mid(pgResourceTypeResStr, 3)

            ElseIf (pgResourceTypeResStr = "") Then
                ' Replace with default empty dictionary
                ' /Resources << ... >>
                pgResourceTypeResStr = "<<" & xobjRefName & " " & xobjID & " " & CStr(xobjGen) & " R>>"

            Else
                ' data exists

            End If





            Call pgResourceDict.SetPropValue(pgResourceType, pgResourceTypeResStr)
            Call pgResourceDict.MarkObjectAsEdited()

            ' this could change in size even if no content was added (could add a carriage return or tab)

            ' update the resources object

            Dim pgResourcesStr_Replace As String = pgResourceDict.BuildDictHeader_AsString
            Call SetPropValue("/Resources", pgResourcesStr_Replace)
            Call MarkObjectAsEdited()
        End Sub

    End Class


    Public Class DocSaveOptions

        Public Version As modPDFobj.PDFsaveVersion = modPDFobj.PDFsaveVersion.Version1pt5
        Public EncryptionPassword As String = ""
        Public EncryptionType As modPDFobj.PDFencryptionType = modPDFobj.PDFencryptionType.None
        Public RecompressAllObjects As Boolean = False


        Protected Friend outTrailerIDarray(0 To 1) As String
    End Class

    Partial Public Class DocEncryptionInfo

        Public ReadOnly docEncryptionType_Streams As PDFencryptionType = PDFencryptionType.Unknown ' /StmF values are allowed to be a different thing than the document default, ie. not all objects must be encrypted with the same method, but much typical they are
        Public ReadOnly docEncryptionType_Strings As PDFencryptionType = PDFencryptionType.Unknown ' /StrF ""

        Public ReadOnly objEncryptDictRef As String = ""    ' this is the reference in the trailer dict, which points the object which contains all the objEncrypt vales below
        Protected Friend objEncryptDictObj As PDFobj_Dict = Nothing  ' cached at first read. Keep just the raw data because we may have to replace some values when saving. Do not update objEncryptDictStr when reading from this string

        Public ReadOnly objEncryptOpenPassword As String = "" ' When we don't know objEncryptDocKey, then this the user-supplied password typed into the GUI
        Public ReadOnly objEncryptOwnerKey As String = ""
        Public ReadOnly objEncryptUserKey As String = ""
        Public ReadOnly objEncryptMetadata As Boolean = True  ' if false, do not encode stream data; metadata is cleartext.

        Public ReadOnly objEncryptDocKey As String = ""  ' at finl save, this is converted into a hex-string
        Public ReadOnly objEncryptOwnerKeyE As String = ""
        Public ReadOnly objEncryptUserKeyE As String = ""
        Public ReadOnly objEncryptPermsStr As String = ""

        ' This determines the type of compression to use in stream data.
        ' This links to cfObjects(). values in the /CF dict
        ' from Table 3.5 of PDF reference 1.6: a CF dict entry has a dict of properties (for exampe, Identity, used for raw streams or a jpeg encoded stream) and 2 acceptable values (can be marked for either/both strings and streams) V2 (RC4) and AESv2 (for both PDF1.6 and PDF2.0)
        ' This determines the type of compression to use in string data.
        ' This links to cfObjects(). values in the /CF dict
        ' These propnames are cleared when no action is required: the default value "Identify" in cfObjects fields; nothing acceptable for /V, /StmF or /Str. 

        ' Typically only one item in this array, but PDF supports a dictionary
        Public ReadOnly docCryptFilterCount As Integer = 0
        Public ReadOnly docCryptFilterIdx_StmF As Integer = -1
        Public ReadOnly docCryptFilterIdx_StrF As Integer = -1

        Public ReadOnly docTrailerIDarrayStr As String = "" ' this is an array. At first save, this is converted to a string with two hex-string elements

        Public Sub New(encryptionInfoToCopy As DocEncryptionInfo)
            Me.docEncryptionType_Streams = encryptionInfoToCopy.docEncryptionType_Streams
            Me.docEncryptionType_Strings = encryptionInfoToCopy.docEncryptionType_Strings
            Me.objEncryptDictRef = encryptionInfoToCopy.objEncryptDictRef
            Me.objEncryptDictObj = encryptionInfoToCopy.objEncryptDictObj
            Me.objEncryptOpenPassword = encryptionInfoToCopy.objEncryptOpenPassword
            Me.objEncryptOwnerKey = encryptionInfoToCopy.objEncryptOwnerKey
            Me.objEncryptUserKey = encryptionInfoToCopy.objEncryptUserKey
            Me.objEncryptMetadata = encryptionInfoToCopy.objEncryptMetadata
            Me.objEncryptDocKey = encryptionInfoToCopy.objEncryptDocKey
            Me.objEncryptOwnerKeyE = encryptionInfoToCopy.objEncryptOwnerKeyE
            Me.objEncryptUserKeyE = encryptionInfoToCopy.objEncryptUserKeyE
            Me.objEncryptPermsStr = encryptionInfoToCopy.objEncryptPermsStr
            ReDim Me.docCryptFilters(0 To encryptionInfoToCopy.docCryptFilters.Length - 1)
            If (encryptionInfoToCopy.docCryptFilters.Length > 0) Then Array.Copy(encryptionInfoToCopy.docCryptFilters, 0, Me.docCryptFilters, 0, encryptionInfoToCopy.docCryptFilters.Length)
            Me.docCryptFilterCount = encryptionInfoToCopy.docCryptFilterCount
            Me.docCryptFilterIdx_StmF = encryptionInfoToCopy.docCryptFilterIdx_StmF
            Me.docCryptFilterIdx_StrF = encryptionInfoToCopy.docCryptFilterIdx_StrF
            Me.docTrailerIDarrayStr = encryptionInfoToCopy.docTrailerIDarrayStr
        End Sub

    End Class

End Module
