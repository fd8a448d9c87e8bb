Option Explicit On

Imports System
Imports System.Math
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Xml.XPath
Imports System.Reflection
Imports System.Security.Cryptography

Partial Module PDFobjFunctions

    ''' <summary>
    ''' Derives the document key for R6 from either the owner or the user password. It validates
    ''' against O or U, then decrypts OE or UE with a key hashed from the matching salt.
    ''' </summary>
    Private Function PDFstr_Crypt_Alg3pt2b_R6_GetDocKeyFromPassword(ByVal inpPassword As String, ByVal encdictO As String, _
                                                                    ByVal encDictU As String, _
                                                                    ByVal encdictOE As String, _
                                                                    ByVal encDictUE As String, _
                                                                    ByVal encdictP As Integer, _
                                                                    ByVal encdictR As Integer, _
                                                                    ByVal trailerdictID1 As String, _
                                                                    ByVal encdictEncryptMetadata As Boolean, _
                                                                    ByVal encdictLength As Integer) As String

        '7) Compute the intermediate user key by decrypting the UE string using AES-256 in no-padding mode with an initialization vector of zero. 
        '  The resulting 32-byte string is the file encryption key.

        Dim hash As New SHA256Managed()

        ' With no padding, TransformFinalBlock throws unless OE and UE are a multiple of 16 bytes
        ' long. CBC with an all-zero IV over such input decrypts each 16-byte block in turn.
        Dim object_aes As New System.Security.Cryptography.AesCryptoServiceProvider()
        object_aes.Mode = System.Security.Cryptography.CipherMode.CBC
        object_aes.Padding = System.Security.Cryptography.PaddingMode.None
        object_aes.KeySize = 256
        object_aes.BlockSize = 128
        Dim ivZeroes As Byte() = New Byte(16 - 1) {}

        ' Mid is 1-based, so a start of 33 reads bytes 32 to 39. O bytes 32-39 feed the owner
        ' check and bytes 40-47 the owner key. U bytes 32-39 feed the user check and bytes 40-47
        ' the user key. O and U must each hold at least 48 bytes, or the Array.Copy calls below
        ' throw.
        Dim Key_Salt_8bytes As String = Mid(encdictO, 32 + 1, 8)
        Dim hashKey_intermediate_8bytes As String = Mid(encdictO, 40 + 1, 8)
        Dim hashKey_validation_8bytes As String = Mid(encDictU, 32 + 1, 8)
        Dim hashKey_Salt_8bytes As String = Mid(encDictU, 40 + 1, 8)

        Dim Key_Salt_8bytes_ArrayB(Key_Salt_8bytes.Length - 1) As Byte
        PDFstream_ArrayB_FromString(Key_Salt_8bytes, Key_Salt_8bytes_ArrayB, 0)
        Dim hashKey_intermediate_8bytes_ArrayB(hashKey_intermediate_8bytes.Length - 1) As Byte
        PDFstream_ArrayB_FromString(hashKey_intermediate_8bytes, hashKey_intermediate_8bytes_ArrayB, 0)
        Dim hashKey_validation_8bytes_ArrayB(hashKey_validation_8bytes.Length - 1) As Byte
        PDFstream_ArrayB_FromString(hashKey_validation_8bytes, hashKey_validation_8bytes_ArrayB, 0)
        Dim hashKey_Salt_8bytes_ArrayB(hashKey_Salt_8bytes.Length - 1) As Byte
        PDFstream_ArrayB_FromString(hashKey_Salt_8bytes, hashKey_Salt_8bytes_ArrayB, 0)

        Dim encdictO_ArrayB(encdictO.Length - 1) As Byte
        PDFstream_ArrayB_FromString(encdictO, encdictO_ArrayB, 0)
        Dim encdictU_ArrayB(encDictU.Length - 1) As Byte
        PDFstream_ArrayB_FromString(encDictU, encdictU_ArrayB, 0)
        Dim encdictOE_ArrayB(encdictOE.Length - 1) As Byte
        PDFstream_ArrayB_FromString(encdictOE, encdictOE_ArrayB, 0)
        Dim encdictUE_ArrayB(encDictUE.Length - 1) As Byte
        PDFstream_ArrayB_FromString(encDictUE, encdictUE_ArrayB, 0)

        'empty by default
        Dim data As Byte() = New Byte() {}
        Dim hashPassword As Byte() = New Byte() {}
        Dim hashKey_intermediate As Byte() = New Byte() {}
        Dim hashKey_intermediate_user As Byte() = New Byte() {}
        Dim hashKey_decrypt_intermediate As Byte() = New Byte() {}

        Dim pwUniArrayB(0) As Byte
        PDFstr_Crtypt_ConvertPWtoUnicode(inpPassword, pwUniArrayB, 127)

        Dim pwByteCount As Integer = pwUniArrayB.Length
        ' The owner input is the password bytes, 8 salt bytes, then the first 48 bytes of U, so
        ' the owner result is tied to the U entry. Example: a 5-byte password gives 5 + 8 + 48 =
        ' 61 bytes.
        data = New Byte(pwByteCount + 8 + 48 - 1) {}
        Array.Copy(pwUniArrayB, 0, data, 0, pwUniArrayB.Length)
        Array.Copy(Key_Salt_8bytes_ArrayB, 0, data, pwByteCount, 8)
        Array.Copy(encdictU_ArrayB, 0, data, pwByteCount + 8, 48)
        hash.Initialize()
        hashPassword = PDFstr_Crypt_Alg3pt12_R6_ComputeHash(inpPassword, encDictU, data)


        Dim saltKeyMatchesPW As Boolean = False


        'get intermediate key with main password?
        If (ArrayB_Compare(hashPassword, 0, encdictO_ArrayB, 0, 32)) Then
            hash.Initialize()

            data = New Byte(pwByteCount + 8 + 48 - 1) {}
            Array.Copy(pwUniArrayB, 0, data, 0, pwUniArrayB.Length)
            Array.Copy(hashKey_intermediate_8bytes_ArrayB, 0, data, pwByteCount, 8)
            Array.Copy(encdictU_ArrayB, 0, data, pwByteCount + 8, 48)
            hashKey_intermediate = PDFstr_Crypt_Alg3pt12_R6_ComputeHash(inpPassword, encDictU, data)

            'get the decrypted intermediate key, for our final documkey compare
            Dim hash_decrypt_intermediate As System.Security.Cryptography.ICryptoTransform = object_aes.CreateDecryptor(hashKey_intermediate, ivZeroes)
            hashKey_decrypt_intermediate = hash_decrypt_intermediate.TransformFinalBlock(encdictOE_ArrayB, 0, encdictOE_ArrayB.Length)
            hash_decrypt_intermediate.Dispose()

            saltKeyMatchesPW = True
        End If

        ' The user check leaves U out, because the first 32 bytes of U are the value being
        ' checked. Example: a 5-byte password gives 13 bytes.
        data = New Byte(pwByteCount + 8 - 1) {}
        Array.Copy(pwUniArrayB, 0, data, 0, pwUniArrayB.Length)
        Array.Copy(hashKey_validation_8bytes_ArrayB, 0, data, pwByteCount, 8)

        hash.Initialize()
        hashPassword = PDFstr_Crypt_Alg3pt12_R6_ComputeHash(inpPassword, "", data)

        ' This check runs even after the owner check matched. If both match, the UE result
        ' overwrites the OE result, so the user path decides the returned key.
        If ArrayB_Compare(hashPassword, 0, encdictU_ArrayB, 0, 32) Then

            hash.Initialize()

            data = New Byte(pwByteCount + 8 - 1) {}
            Array.Copy(pwUniArrayB, 0, data, 0, pwUniArrayB.Length)
            Array.Copy(hashKey_Salt_8bytes_ArrayB, 0, data, pwByteCount, 8)
            hashKey_intermediate_user = PDFstr_Crypt_Alg3pt12_R6_ComputeHash(inpPassword, "", data)

            Dim hash_decrypt_intermediate As System.Security.Cryptography.ICryptoTransform = object_aes.CreateDecryptor(hashKey_intermediate_user, ivZeroes)
            hashKey_decrypt_intermediate = hash_decrypt_intermediate.TransformFinalBlock(encdictUE_ArrayB, 0, encdictUE_ArrayB.Length)
            hash_decrypt_intermediate.Dispose()

            saltKeyMatchesPW = True


        End If
        hash.Dispose()

        If saltKeyMatchesPW = False Then

        End If

        object_aes.Dispose()

        ' When neither check matched, hashKey_decrypt_intermediate is still the empty array, and
        ' the key string is built from zero bytes.
        Dim docKeyString As String = ArrayB_GetString(hashKey_decrypt_intermediate, 0, hashKey_decrypt_intermediate.Length)


        PDFstr_Crypt_Alg3pt2b_R6_GetDocKeyFromPassword = docKeyString


    End Function

    ''' <summary>
    ''' Same steps as the R6 routine, except that every hash here is a single SHA-256 pass instead
    ''' of a call to PDFstr_Crypt_Alg3pt12_R6_ComputeHash.
    ''' </summary>
    Private Function PDFstr_Crypt_Alg3pt2a_R5_GetDocKeyFromPassword(ByVal inpPassword As String, ByVal encdictO As String, _
                                                                    ByVal encDictU As String, _
                                                                    ByVal encdictOE As String, _
                                                                    ByVal encDictUE As String, _
                                                                    ByVal encdictP As Integer, _
                                                                    ByVal encdictR As Integer, _
                                                                    ByVal trailerdictID1 As String, _
                                                                    ByVal encdictEncryptMetadata As Boolean, _
                                                                    ByVal encdictLength As Integer) As String


        '2a Algorithm 3.2a Computing the encryption key
        '  To understand the algorithm below, it is necessary to first understand the information in 7.6.4.3.2, “Algorithm 3.2 Computing
        '   an Encryption Key.” In the algorithm below, the password is first converted from the input text encoding
        '   to Unicode in the PDFDocEncoding or ISO/IEC 8859-1 encodings, as appropriate (see 7.6.4.3.3, “Algorithm 3.2a, step (a)”).

        'a)  Validate the user password by computing its hash as specified by Algorithm 2.B followed by taking the first 32 bytes of the result. 
        '    If the result is equal to the 32-byte string stored as elements 1-32 of the U array, on return from Step 3, 
        '    use the following step (b) to compute the intermediate 32-byte key; 
        '    otherwise, fail to open the file by returning an error.

        Dim hash_sha256 As New SHA256Managed()

        Dim object_aes As New System.Security.Cryptography.AesCryptoServiceProvider()

        'The algorithm to decrypt the string using the AES-256 in no-padding mode with an initialization vector of zero.
        object_aes.Mode = System.Security.Cryptography.CipherMode.CBC
        object_aes.Padding = System.Security.Cryptography.PaddingMode.None

        object_aes.KeySize = 256
        object_aes.BlockSize = 128

        Dim iv As Byte() = New Byte(16 - 1) {}

        Dim Key_Salt_8bytes As String = Mid(encdictO, 32 + 1, 8)
        Dim hashKey_intermediate_8bytes As String = Mid(encdictO, 40 + 1, 8)
        Dim hashKey_validation_8bytes As String = Mid(encDictU, 32 + 1, 8)
        Dim hashKey_Salt_8bytes As String = Mid(encDictU, 40 + 1, 8)

        Dim Key_Salt_8bytes_ArrayB(Key_Salt_8bytes.Length - 1) As Byte
        PDFstream_ArrayB_FromString(Key_Salt_8bytes, Key_Salt_8bytes_ArrayB, 0)
        Dim hashKey_intermediate_8bytes_ArrayB(hashKey_intermediate_8bytes.Length - 1) As Byte
        PDFstream_ArrayB_FromString(hashKey_intermediate_8bytes, hashKey_intermediate_8bytes_ArrayB, 0)
        Dim hashKey_validation_8bytes_ArrayB(hashKey_validation_8bytes.Length - 1) As Byte
        PDFstream_ArrayB_FromString(hashKey_validation_8bytes, hashKey_validation_8bytes_ArrayB, 0)
        Dim hashKey_Salt_8bytes_ArrayB(hashKey_Salt_8bytes.Length - 1) As Byte
        PDFstream_ArrayB_FromString(hashKey_Salt_8bytes, hashKey_Salt_8bytes_ArrayB, 0)

        Dim encdictO_ArrayB(encdictO.Length - 1) As Byte
        PDFstream_ArrayB_FromString(encdictO, encdictO_ArrayB, 0)
        Dim encdictU_ArrayB(encDictU.Length - 1) As Byte
        PDFstream_ArrayB_FromString(encDictU, encdictU_ArrayB, 0)
        Dim encdictOE_ArrayB(encdictOE.Length - 1) As Byte
        PDFstream_ArrayB_FromString(encdictOE, encdictOE_ArrayB, 0)
        Dim encdictUE_ArrayB(encDictUE.Length - 1) As Byte
        PDFstream_ArrayB_FromString(encDictUE, encdictUE_ArrayB, 0)

        'empty by default
        Dim keyToCheck As Byte() = New Byte() {}
        Dim hashPassword As Byte() = New Byte() {}
        Dim hashKey_intermediate As Byte() = New Byte() {}
        Dim hashKey_intermediate_user As Byte() = New Byte() {}
        Dim hashKey_decrypt_intermediate As Byte() = New Byte() {}

        Dim pwUniArrayB(0) As Byte
        PDFstr_Crtypt_ConvertPWtoUnicode(inpPassword, pwUniArrayB, 127)

        Dim pwByteCount As Integer = pwUniArrayB.Length
        keyToCheck = New Byte(pwByteCount + 8 + 48 - 1) {}
        Array.Copy(pwUniArrayB, 0, keyToCheck, 0, pwUniArrayB.Length)
        Array.Copy(Key_Salt_8bytes_ArrayB, 0, keyToCheck, pwByteCount, 8)
        Array.Copy(encdictU_ArrayB, 0, keyToCheck, pwByteCount + 8, 48)
        hash_sha256.Initialize()
        ' A single SHA-256 gives 32 bytes: the first 32 are compared with O below, and the same
        ' size serves as an AES-256 key at the decryptor.
        hashPassword = hash_sha256.ComputeHash(keyToCheck, 0, keyToCheck.Length)

        Dim saltKeyMatchesPW As Boolean = False

        '(b) Compute an intermediate key by computing the hash as specified in step (a) (of algorithm 3.2a)
        'but using the key salt as its input;
        If (ArrayB_Compare(hashPassword, 0, encdictO_ArrayB, 0, 32)) Then
            hash_sha256.Initialize()

            keyToCheck = New Byte(pwByteCount + 8 + 48 - 1) {}
            Array.Copy(pwUniArrayB, 0, keyToCheck, 0, pwUniArrayB.Length)
            Array.Copy(hashKey_intermediate_8bytes_ArrayB, 0, keyToCheck, pwByteCount, 8)
            Array.Copy(encdictU_ArrayB, 0, keyToCheck, pwByteCount + 8, 48)
            hashKey_intermediate = hash_sha256.ComputeHash(keyToCheck, 0, keyToCheck.Length)

            'get the decrypted intermediate key, for our final documkey compare
            Dim hash_decrypt_intermediate As System.Security.Cryptography.ICryptoTransform = object_aes.CreateDecryptor(hashKey_intermediate, iv)
            hashKey_decrypt_intermediate = hash_decrypt_intermediate.TransformFinalBlock(encdictOE_ArrayB, 0, encdictOE_ArrayB.Length)
            hash_decrypt_intermediate.Dispose()

            saltKeyMatchesPW = True
        End If

        keyToCheck = New Byte(pwByteCount + 8 - 1) {}
        Array.Copy(pwUniArrayB, 0, keyToCheck, 0, pwUniArrayB.Length)
        Array.Copy(hashKey_validation_8bytes_ArrayB, 0, keyToCheck, pwByteCount, 8)
        hash_sha256.Initialize()
        hashPassword = hash_sha256.ComputeHash(keyToCheck, 0, keyToCheck.Length)

        ' The user check runs after the owner check; when both match, the UE result replaces the
        ' OE result.
        If ArrayB_Compare(hashPassword, 0, encdictU_ArrayB, 0, 32) Then

            hash_sha256.Initialize()

            keyToCheck = New Byte(pwByteCount + 8 - 1) {}
            Array.Copy(pwUniArrayB, 0, keyToCheck, 0, pwUniArrayB.Length)
            Array.Copy(hashKey_Salt_8bytes_ArrayB, 0, keyToCheck, pwByteCount, 8)

            hashKey_intermediate_user = hash_sha256.ComputeHash(keyToCheck, 0, keyToCheck.Length)

            Dim hash_decrypt_intermediate As System.Security.Cryptography.ICryptoTransform = object_aes.CreateDecryptor(hashKey_intermediate_user, iv)
            hashKey_decrypt_intermediate = hash_decrypt_intermediate.TransformFinalBlock(encdictUE_ArrayB, 0, encdictUE_ArrayB.Length)
            hash_decrypt_intermediate.Dispose()

            saltKeyMatchesPW = True


        End If
        hash_sha256.Dispose()

        If saltKeyMatchesPW = False Then

        End If

        object_aes.Dispose()

        Dim docKeyString As String = ArrayB_GetString(hashKey_decrypt_intermediate, 0, hashKey_decrypt_intermediate.Length)


        PDFstr_Crypt_Alg3pt2a_R5_GetDocKeyFromPassword = docKeyString


    End Function

    Public Function PDFstr_Crypt_GetPDFobjEncryptionType(ByVal encDictLength As Integer, _
                                                         ByVal encDictV As Integer, _
                                                         ByVal encDictR As Integer, _
                                                         ByVal cfCFM As String) As PDFencryptionType
        Dim retEncType As PDFencryptionType = PDFencryptionType.Unknown
        ' R 2 and 3 map only Length 40 or 128. R 4 also depends on CFM, and "/AESV2" is accepted
        ' only with Length 128. R 5 and 6 ignore Length and CFM. Everything else is Unknown.
        If encDictR = 2 Then
            If encDictLength = 40 Then
                retEncType = PDFencryptionType.Version1pt3_RC4_40bit
            ElseIf encDictLength = 128 Then
                retEncType = PDFencryptionType.Version1pt5_RC4_128bit
            Else
                retEncType = PDFencryptionType.Unknown
            End If
        ElseIf encDictR = 3 Then
            If encDictLength = 40 Then
                retEncType = PDFencryptionType.Version1pt3_RC4_40bit
            ElseIf encDictLength = 128 Then
                retEncType = PDFencryptionType.Version1pt5_RC4_128bit
            Else
                retEncType = PDFencryptionType.Unknown
            End If
        ElseIf encDictR = 4 Then
            Select Case cfCFM   'encCryptFilterDictCFM
                Case "/V2"
                    If encDictLength = 40 Then
                        retEncType = PDFencryptionType.Version1pt3_RC4_40bit
                    ElseIf encDictLength = 128 Then
                        retEncType = PDFencryptionType.Version1pt5_RC4_128bit
                    Else
                        retEncType = PDFencryptionType.Unknown
                    End If
                Case "/AESV2"
                    If encDictLength = 128 Then
                        retEncType = PDFencryptionType.Version1pt6_AES2_128bit
                    Else
                        retEncType = PDFencryptionType.Unknown
                    End If
                Case Else
                    retEncType = PDFencryptionType.Unknown
            End Select
        ElseIf encDictR = 5 Then
            retEncType = PDFencryptionType.Version1pt8_AES3_256bit_XL3
        ElseIf encDictR = 6 Then
            retEncType = PDFencryptionType.Version1pt9_AES3_256bit_XL8
        Else
            retEncType = PDFencryptionType.Unknown
        End If

        PDFstr_Crypt_GetPDFobjEncryptionType = retEncType
    End Function

    Public Function PDFstr_Crypt_GetDocKeyFromPassword(ByVal inpPassword As String, ByVal encdictO As String, ByVal encDictU As String, ByVal encdictP As Integer, ByVal trailerdictID1 As String, ByVal encdictR As Integer, ByVal encdictEncryptMetadata As Boolean, ByVal encdictLength As Integer, _
                                                       ByVal encDictV As Integer, _
                                                       ByVal encDictOE As String, _
                                                       ByVal encDictUE As String) As String

        'Algorithm 3.2a Computing the encryption key
        '  To understand the algorithm below, it is necessary to first understand the information in 7.6.4.3.2, “Algorithm 3.2 Computing
        '   an Encryption Key.” In the algorithm below, the password is first converted from the input text encoding
        '   to Unicode in the PDFDocEncoding or ISO/IEC 8859-1 encodings, as appropriate (see 7.6.4.3.3, “Algorithm 3.2a, step (a)”).

        'a)  Validate the user password by computing its hash as specified by Algorithm 2.B followed by taking the first 32 bytes of the result. 
        '    If the result is equal to the 32-byte string stored as elements 1-32 of the U array, on return from Step 3, 
        '    use the following step (b) to compute the intermediate 32-byte key; 
        '    otherwise, fail to open the file by returning an error.

        If encdictR = 6 Then
            Return PDFstr_Crypt_Alg3pt2b_R6_GetDocKeyFromPassword(inpPassword, encdictO, encDictU, encDictOE, encDictUE, encdictP, encdictR, trailerdictID1, encdictEncryptMetadata, encdictLength)
        ElseIf encdictR = 5 Then
            Return PDFstr_Crypt_Alg3pt2a_R5_GetDocKeyFromPassword(inpPassword, encdictO, encDictU, encDictOE, encDictUE, encdictP, encdictR, trailerdictID1, encdictEncryptMetadata, encdictLength)
        ElseIf encdictR = 4 Then
            Return PDFstr_Crypt_Alg3pt2_GetDocKeyFromPassword(inpPassword, encdictO, encdictP, trailerdictID1, encdictR, encdictEncryptMetadata, encdictLength)
        ElseIf encdictR < 4 Then
            Return PDFstr_Crypt_Alg3pt2_GetDocKeyFromPassword(inpPassword, encdictO, encdictP, trailerdictID1, encdictR, encdictEncryptMetadata, encdictLength)
        Else
            MsgBox("Still need to program this")
            Return ""
        End If
    End Function

    Private Function PDFstr_Crypt_Alg3pt2_GetDocKeyFromPassword(ByVal inpPassword As String, ByVal encdictO As String, ByVal encdictP As Integer, ByVal trailerdictID1 As String, ByVal encdictR As Integer, ByVal encdictEncryptMetadata As Boolean, ByVal encdictLength As Integer) As String
        '7.6.3.4.3. Algorithm 3.2: Computing an encryption key
        '  The following algorithm shall be used to compute an encryption key that may be used to encrypt or decrypt
        '   the document. This algorithm conforms to The MD5 Message-Digest Algorithm located at http://www.ietf.org/rfc/rfc1321.txt with
        '    minor differences that are described in the implementation notes described at the end of this algorithm.

        'Prili komplikovane, tak si davam strukturovane kroky.:

        'Step 1
        '  Pad or truncate the password string to exactly 32 bytes. If the password string is more than 32 bytes long, 
        '  use only its first 32 bytes; if it is less than 32 bytes long, pad it by appending the required number of additional
        '  bytes from the beginning of the following padding string:
        '                   4C 2E BE 4E 75 82 14 56 2E AA 96 D0 83 F3 EC F9 
        '                   D8 35 0A 0A 8C 4A F3 C8 EC 56 0A 03 A6 5C 44 3A
        '  (that is, if the password string is 20 bytes long, append the first 12 bytes of the above padding string to the password string).

        'Step 1 - Pad the password. Make sure the password does not exceed 32 bytes.
        Dim encodedPasswordString As String = PDFstr_Crypt_Alg3pt2step1_AddPaddingToPassword(inpPassword)

        ' This string is used as a byte buffer, one character per byte, and is only turned into
        ' bytes at step 7.
        Dim encodedPasswordWithAditionalControlBytesString As String = ""

        'Step 2 - initialize the MD5 hash function and pass the result of step 1.
        encodedPasswordWithAditionalControlBytesString = encodedPasswordWithAditionalControlBytesString & encodedPasswordString

        'Step 3 - Pass the value of the encryption dictionary’s O entry to the MD5 hash function.
        ' Algorithm 3.3 step f) shows the values of the bytes that shall be passed if /R is number 3 or greater.
        '   ( Test for this feature by testing whether the decrypted permissions value has bits 9 and 10 equal to 1)
        encodedPasswordWithAditionalControlBytesString = encodedPasswordWithAditionalControlBytesString & encdictO

        'Step 4 - Treat the value of the P entry as an unsigned 4-byte integer and pass these bytes to the MD5 hash
        '  function, low-order byte first.
        'HotFix 7.8.885
        Dim encdictPint As Integer = CInt(Val(encdictP))
        ' BitConverter follows the machine byte order, which is little-endian under .NET Framework
        ' on Windows, so the low-order byte comes first as step 4 requires. Example: P = -4 gives
        ' the bytes FC FF FF FF.
        Dim encdictPasBytes() As Byte = System.BitConverter.GetBytes(encdictPint)
        encodedPasswordWithAditionalControlBytesString &= Chr(encdictPasBytes(0)) & Chr(encdictPasBytes(1)) & Chr(encdictPasBytes(2)) & Chr(encdictPasBytes(3))

        'Step 5 - Pass the first element of the files ID array to the MD5 hash function.
        encodedPasswordWithAditionalControlBytesString = encodedPasswordWithAditionalControlBytesString & trailerdictID1

        'Step 6 - If document metadata is not being encrypted, pass 4 bytes with the value 0xFFFFFFFF to the MD5 hash function. (7.6.3 Standard Security Handler, part 7.6.3.3 Standard Encryption Dictionary table 21 - EncryptMetadata )
        If encdictR >= 4 Then
            ' The four 0xFF bytes are added only when R is 4 or more and metadata is not
            ' encrypted. For R 2 and 3 the flag has no effect.
            If encdictEncryptMetadata = False Then
                encodedPasswordWithAditionalControlBytesString = encodedPasswordWithAditionalControlBytesString & Chr(255) & Chr(255) & Chr(255) & Chr(255)
            End If
        End If


        'Step 7 - Compute the MD5 hash function from the values input in steps 1-6.
        Dim encodedPasswordWithAditionalControlBytesAsByteArray() As Byte = New Byte(0) {}
        PDFstream_ArrayB_FromString(encodedPasswordWithAditionalControlBytesString, encodedPasswordWithAditionalControlBytesAsByteArray, 0)

        Dim md5ComputedHash As Byte() = New Byte(0) {}
        Dim md5Prov As New System.Security.Cryptography.MD5CryptoServiceProvider()
        md5ComputedHash = md5Prov.ComputeHash(encodedPasswordWithAditionalControlBytesAsByteArray)

        'Step 8 - Do the followint 50 times only if /R is 3 or greater, otherwise skip to step 9
        If encdictR >= 3 Then
            Dim i As Integer
            Dim remainingMD5HashInput As Integer = md5ComputedHash.Length
            ' n = Length \ 8. For example, Length 128 re-hashes 16 bytes 50 times, and Length 40
            ' re-hashes 5 bytes. A Length above 128 makes n exceed the 16-byte MD5 output, and
            ' Array.Copy throws.
            remainingMD5HashInput = encdictLength \ 8
            For i = 0 To 50 - 1
                'Take the output from the previous MD5 hash function and pass the first n bytes of this output as imput into a new MD5 hash function.
                Dim md5HashInput() As Byte = New Byte(remainingMD5HashInput - 1) {}

                'Fill n bytes
                System.Array.Copy(md5ComputedHash, 0, md5HashInput, 0, md5HashInput.Length)

                'Do hash
                md5ComputedHash = md5Prov.ComputeHash(md5HashInput)
            Next
        End If
        md5Prov.Dispose()

        'Step 9 - Set the encryption key to the first n bytes of the output from the final MD5 hash function,
        ' where n shall always be 5 for security handlers of /R 2 or less but, starting with security handlers of /R 3 or greater,
        ' shall depend on the value of the encryption dictionary’s Length entry.

        Dim encKeyAmtBytes As Integer = 0
        ' R 2 always yields a 5-byte key whatever Length says. From R 3 the key length follows
        ' Length, for example 128 \ 8 = 16 bytes.
        If encdictR = 2 Then
            encKeyAmtBytes = 5
        ElseIf encdictR >= 3 Then
            encKeyAmtBytes = encdictLength \ 8
        End If
        Dim retDocKeyString As String = ArrayB_GetString(md5ComputedHash, 0, encKeyAmtBytes)

        PDFstr_Crypt_Alg3pt2_GetDocKeyFromPassword = retDocKeyString
    End Function


    Public Function PDFstr_Crypt_GetKeyForObject(ByVal inpDocKey As String, ByVal objID As Integer, ByVal objGen As UShort, ByVal encFilterCFM As String, ByVal encdictV As Integer, ByVal encdictLength As Integer, ByVal encdictR As Integer) As String
        'Algorithm 3.1 Encryption of data using the RC4 or AES algorithms https://www.adobe.com/content/dam/acom/en/devnet/acrobat/pdfs/PDF32000_2008.pdf#page=128
        ' Note: This support encryption of top-level objects and stream or string objects within object streams. Content within a string object or page content cannot be encrypted individually
        ' A string object or stream shall be encrypted by using an algorithm under a crypt filter. page 129.
        ' If the algorithm specified by the CFM entry is V2 (RC4), the following steps shall be performed in order to compute an object key.
        ' If the CFM is AESV2 (text 311), the following steps shall be performed in order to compute an object key.

        'AES-256 (R=5 or 6) then encryption key is directly used for encryption without further processing or modification (7.6.3.4)
        If encdictR = 6 Then
            Return PDFstr_Crypt_Alg3pt1a_GetKeyForObject(inpDocKey)
        ElseIf encdictR = 5 Then
            Return PDFstr_Crypt_Alg3pt1a_GetKeyForObject(inpDocKey)
        ElseIf encdictR < 5 Then
            Return PDFstr_Crypt_Alg3pt1_GetKeyForObject(inpDocKey, objID, objGen, encFilterCFM, encdictV, encdictLength)
        Else
            Throw New PDFobj_Exception(Nothing, "Unknown encrytion value: R = " & encdictR)
        End If
    End Function


    Private Function PDFstr_Crypt_Alg3pt1a_GetKeyForObject(ByVal inpDocKey As String) As String
        Return inpDocKey
    End Function

    Private Function PDFstr_Crypt_Alg3pt1_GetKeyForObject(ByVal inpDocKey As String, ByVal objID As Integer, ByVal objGen As UShort, ByVal encFilterCFM As String, ByVal encdictV As Integer, ByVal encdictLength As Integer) As String

        'V = 1
        Dim MDkeyAmtFromStartOffset As Integer = Len(inpDocKey)

        'V > 1
        If encdictV > 1 Then
            MDkeyAmtFromStartOffset = encdictLength \ 8
        End If

        'Algorithm 3.1 Encryption of data using the RC4 or AES algorithms
        '  Note: This support encryption of top-level objects and stream or string objects within object streams. Content within
        '  a string object or page content cannot be encrypted individually
        '  page 129.

        '2. Obtain the object number and generation number from the object identifier of the string or stream to be encrypted (see 7.3.10, “Indirect Objects”).
        '   If the string is a direct object, use the identifier of the indirect object containing it.

        '3. For all steps below, treat the object number and generation number as binary integers stored as (3 or 2-byte, unsigned integer - see the table below), low-order byte first (see 7.2.3, “Character Set”)
        '   - that is, starting at the least significant digit. (That is object number, hex 91 11 would use as first for byte 11 then for bytes 91.)
        'For all steps below, treat the object number and generation number as binary integers stored as 3 bytes
        '   and 2 bytes, in low-order byte order, respectively.
        'https://www.adobe.com/content/dam/acom/en/devnet/acrobat/pdfs/PDF32000_2008.pdf#page=128

        '4. Append the low-order 3 bytes of the object number to the encryption_key followed by the low-order 2 bytes of the generation number.
        '5. If using the AES algorithm, extend the encryption_key by adding the value 0x73416C54,
        '   which corresponds to the hexadecimal equivalent of the characters sAlT, which is appended (low-order byte first). Check

        Dim useAESsalt As Boolean = False
        ' The salt is added only for an exact, case-sensitive "/AESV2" match. Any other CFM,
        ' including "/V2", gets the RC4 form.
        If encFilterCFM = "/AESV2" Then
            useAESsalt = True
        End If

        Dim MDKOtherKeyData As String = inpDocKey
        MDKOtherKeyData = MDKOtherKeyData & PDFstr_Crypt_Alg3pt1step2_GetKeyPadding(objID, objGen, useAESsalt)


        '6) Initialize the MD5 hash function and pass the result of step 4 as input to this function.
        Dim md5_hash As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        Dim md5_hash_input_as_ByteArray() As Byte = New Byte(0) {}
        PDFstream_ArrayB_FromString(MDKOtherKeyData, md5_hash_input_as_ByteArray, 0)
        Dim md5_hash_bytes() As Byte = New Byte(0) {}
        md5_hash_bytes = md5_hash.ComputeHash(md5_hash_input_as_ByteArray)
        md5_hash.Dispose()

        Dim returnString As String = ""
        ' Each digest byte becomes one character, keeping the one-byte-per-character form used for
        ' keys.
        For Each byt As Byte In md5_hash_bytes
            returnString &= Chr(byt)
        Next

        'Use the first (n + 5) bytes of the hash as the key, at most 16 bytes.
        Dim encKeyAmtBytes As Integer = MDkeyAmtFromStartOffset + 5
        If encKeyAmtBytes > 16 Then
            encKeyAmtBytes = 16
        End If
        Dim retDocKeyString As String = Left(returnString, encKeyAmtBytes)

        PDFstr_Crypt_Alg3pt1_GetKeyForObject = retDocKeyString
    End Function



    Public Sub PDFstr_ToBytes(ByRef inpString As String, ByRef retByteArray() As Byte, ByRef retNumBytes As Integer)
        ' Windows-1252 is a single-byte code page, so one character normally yields one byte. The
        ' count returned is the character count, not the array length.
        retByteArray = System.Text.Encoding.GetEncoding(1252).GetBytes(inpString)
        retNumBytes = inpString.Length

        If retByteArray.Length <> inpString.Length Then

        End If
    End Sub

    Public Function PDFstream_GetBestImageCompressionFilter_Bytes(ByRef imgRasterBytes() As Byte, ByRef compressedBytes() As Byte, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDataBitDepth As Integer, ByVal imgDataIsJPEG As Boolean, ByVal returnInlineCode As Boolean, Optional ByRef retFilterValue As String = "", Optional ByRef retDecodeParmsValue As String = "") As String
        'Def: StreamFilter_Deflate_CompressBytes, StreamFilter_RunLength_CompressBytes, StreamFilter_LZW_CompressBytes, ArrayInt_GetLowestValueIndex, CCITT_RasterBytes1bitToGroup4, ArrayB_InvertBits,  
        'Def: PDFstream_GetBestImageCompressionFilter_1bit, PDFstream_GetBestImageCompressionFilter_GrayOrColor

        Dim bestComprFilter As String
        ' Only a bit depth of 1 goes to the monochrome picker; every other depth uses the gray or
        ' color picker.
        If imgDataBitDepth = 1 Then
            bestComprFilter = PDFstream_GetBestImageCompressionFilter_1bit(imgRasterBytes, compressedBytes, imgWidth, imgHeight, returnInlineCode)
        Else
            bestComprFilter = PDFstream_GetBestImageCompressionFilter_GrayOrColor(imgRasterBytes, compressedBytes, imgWidth, imgHeight, imgDataBitDepth, imgDataIsJPEG)
        End If

        Dim filterKeyName As String = "/Filter"
        Dim decodeParmsKeyName As String = "/DecodeParms"
        If returnInlineCode And imgDataBitDepth = 1 Then
            filterKeyName = "/F"
            decodeParmsKeyName = "/DP"
        End If

        Dim retDecodeParmsValueItemPos As Integer
        retDecodeParmsValueItemPos = InStr(1, bestComprFilter, decodeParmsKeyName)

        'PDF32000_2008.pdf page 27, top of page "table 8 - Abbreviations for standard filter names"
        retDecodeParmsValue = ""
        retFilterValue = ""


        ' The split assumes the text starts with "/Filter", or "/F" for inline 1-bit code. Example:
        ' "/Filter/CCITTFaxDecode/DecodeParms<</K -1/Columns 200>>" gives a filter value of
        ' "/CCITTFaxDecode" and DecodeParms of "<</K -1/Columns 200>>".
        If retDecodeParmsValueItemPos > 0 Then
            retFilterValue = Left(bestComprFilter, retDecodeParmsValueItemPos - 1)
            retFilterValue = Trim(Mid(retFilterValue, 1 + Len(filterKeyName)))
            retDecodeParmsValue = Trim(Mid(bestComprFilter, retDecodeParmsValueItemPos + Len(decodeParmsKeyName)))
        Else
            ' Without the DecodeParms key, everything after the leading filter key becomes the
            ' filter value. An empty best filter gives two empty strings.
            retFilterValue = Trim(Mid(bestComprFilter, 1 + Len(filterKeyName)))
            retDecodeParmsValue = ""
        End If
        PDFstream_GetBestImageCompressionFilter_Bytes = bestComprFilter


    End Function


    ''' <summary>
    ''' Picks the smallest encoding of a 1-bit raster among raw, G4, Flate over G4, Flate,
    ''' RunLength, Flate over RunLength and LZW. Returns the filter text and sets compressedBytes to
    ''' the chosen bytes.
    ''' </summary>
    Private Function PDFstream_GetBestImageCompressionFilter_1bit(ByRef imgRasterBytes() As Byte, ByRef compressedBytes() As Byte, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal returnInlineCode As Boolean) As String
        'Def: CCITT_RasterBytes1bitToGroup4, StreamFilter_Deflate_compressBytes, StreamFilter_Runlength_compressBytes, StreamFilter_LZW_compressionBytes
        'SIMILAR TO PDFstream_GetBestImageCompressionFilter_Bytes() for color or grayscale images
        '7/10/09. Comment: used this a lot for comparing filter options

        'FIND BEST COMPRESSION FILTER

        '1. Check which compression return the smallest byte array length


        '2. Return the array with the smallest length

        Dim use_Flate As Boolean = True
        Dim use_G4 As Boolean = True
        Dim use_RunLength As Boolean = True
        Dim use_lzwCompression As Boolean = False
        Dim use_RunLengthAndFlate As Boolean = False
        Dim use_flateComprAndGroup4 As Boolean = True

        If returnInlineCode Then
            ' Inline images under 60 bytes skip Flate over G4 even when G4 itself is tried.
            If imgRasterBytes.Length < 60 Then
                use_flateComprAndGroup4 = False
            End If
        End If

        Dim origRawLength As Integer = imgRasterBytes.Length

        Dim copy_of_imgRasterBytes(imgRasterBytes.Length - 1) As Byte
        Array.Copy(imgRasterBytes, 0, copy_of_imgRasterBytes, 0, imgRasterBytes.Length)
        ' Flate, RunLength, LZW and the unfiltered result all use this inverted copy. G4 alone
        ' uses the original bits. Flate over G4 also uses the original bits.
        ArrayB_InvertBits(copy_of_imgRasterBytes)

        ' Under 10 bytes no filter is tried. The inverted raw bytes are returned with empty filter
        ' text, which the caller sees as "no filter".
        If imgRasterBytes.Length < 10 Then
            compressedBytes = New Byte(origRawLength - 1) {}
            Array.Copy(copy_of_imgRasterBytes, 0, compressedBytes, 0, origRawLength)
            Return ""
        End If

        '7.4.2 LZWDecode Filter
        '  ...When encoding in a PDF, any of codes 0 to 4095 may follow an initial clear-table code, but no
        '   code larger than 4095 shall ever be used.
        '  ...When encoding, the encoder shall issue a clear-table code when the table is full
        'Compression 12 requires more memory and the PDF-viewer implementation should be verified (This is a new feature in 7.10.885 [2009/10/01])
        '  12    May TIFF viewer implementations require numerical LZW compression to be limited to 12 bits ("maximum
        '        number compatible").
        Const lzwComprValue As Integer = 12

        '2 - Get minimum length for each method
        '    A method is only used if the raw data is longer than its filter text.

        '2.1 - G4 compression
        Dim g4Filetext As String = "/Filter/CCITTFaxDecode/DecodeParms<</K -1/Columns " & imgWidth & ">>"
        If returnInlineCode Then
            g4Filetext = "/F/CCF/DP<</K -1/Columns " & imgWidth & ">>"
        End If
        Dim g4_compr_array() As Byte = New Byte(0) {}
        Dim g4FiletextLen As Integer = Len(g4Filetext)
        ' A filter is only tried when the raw data is longer than its own filter text. Otherwise
        ' its score, the filter text length plus a non-negative output length, could at best tie
        ' the raw bytes.
        If origRawLength > g4FiletextLen Then
        Else
            use_G4 = False
        End If
        If use_G4 Then
            CCITT_RasterBytes1bitToGroup4(imgRasterBytes, imgWidth, imgHeight, 1, g4_compr_array, True)
        End If
        Dim g4_compr_array_Len As Integer = g4_compr_array.Length

        '2.2 - Flate compression + G4
        Dim flate_compr_G4_filetext As String = "/Filter[/FlateDecode/CCITTFaxDecode]/DecodeParms[<<>> <</K -1/Columns " & imgWidth & ">>]"
        If returnInlineCode Then
            flate_compr_G4_filetext = "/F[/Fl/CCF]/DP[<<>> <</K -1/Columns " & imgWidth & ">>]"
        End If
        Dim flate_compr_G4_Array() As Byte = New Byte(0) {}
        Dim flate_compr_G4_ArrayLen As Integer
        Dim flate_compr_G4_FiletextLen As Integer = Len(flate_compr_G4_filetext)
        If origRawLength > flate_compr_G4_FiletextLen Then
        Else
            use_flateComprAndGroup4 = False
        End If

        If use_flateComprAndGroup4 Then
            If returnInlineCode Then
                ' For inline images the Flate stage reuses the G4 output from above, so it is
                ' empty when G4 was skipped.
                modFileAPI.StreamFilter_Deflate_CompressBytes(g4_compr_array, g4_compr_array.Length, flate_compr_G4_Array, flate_compr_G4_ArrayLen)
            Else
                Dim g4_Array() As Byte = New Byte(0) {}
                CCITT_RasterBytes1bitToGroup4(imgRasterBytes, imgWidth, imgHeight, 1, g4_Array, True)
                modFileAPI.StreamFilter_Deflate_CompressBytes(g4_Array, g4_Array.Length, flate_compr_G4_Array, flate_compr_G4_ArrayLen)
            End If
        End If

        '/Filter/FlateDecode
        '2.3 - Flate compression (Does not help a lot by itself, unless many duplicate image rasters)
        Dim flate_Filetext As String = "/Filter/FlateDecode"
        If returnInlineCode Then
            flate_Filetext = "/F/Fl"
        End If
        Dim flate_DeflateArray() As Byte = New Byte(0) {}
        Dim flate_DeflateArrayLen As Integer
        Dim flateFiletextLen As Integer = Len(flate_Filetext)
        If origRawLength > flateFiletextLen Then
        Else
            use_Flate = False
        End If

        If use_Flate Then
            modFileAPI.StreamFilter_Deflate_CompressBytes(copy_of_imgRasterBytes, copy_of_imgRasterBytes.Length, flate_DeflateArray, flate_DeflateArrayLen)
        End If

        '/Filter/RunLengthDecode
        '2.4 - RunLength
        Dim runLengthFiletext As String = "/Filter/RunLengthDecode"
        If returnInlineCode Then
            runLengthFiletext = "/F/RL"
        End If
        Dim runLengthArray() As Byte = New Byte(0) {}
        Dim runLengthArrayLen As Integer
        Dim runLengthFiletTextLen As Integer = Len(runLengthFiletext)
        If origRawLength > runLengthFiletTextLen Then
        Else
            use_RunLength = False
        End If

        If use_RunLength Then
            modFileAPI.StreamFilter_RunLength_CompressBytes(copy_of_imgRasterBytes, copy_of_imgRasterBytes.Length, runLengthArray, runLengthArrayLen)
        End If

        '2.5 - Flate compression + RunLength 
        Dim flateCompr_RunLengthText As String = "/Filter[/FlateDecode/RunLengthDecode]"
        If returnInlineCode Then
            flateCompr_RunLengthText = "/F[/Fl/RL]"
        End If
        Dim flateCompr_RunLengthArray() As Byte = New Byte(0) {}
        Dim flateCompr_RunLengthArrayLen As Integer
        Dim flateCompr_RunLengthTextLen As Integer = Len(flateCompr_RunLengthText)
        If origRawLength > flateCompr_RunLengthTextLen Then
        Else
            use_RunLengthAndFlate = False
        End If

        If use_RunLengthAndFlate Then
            modFileAPI.StreamFilter_Deflate_CompressBytes(runLengthArray, runLengthArray.Length, flateCompr_RunLengthArray, flateCompr_RunLengthArrayLen)
        End If

        '2.6 - LZW
        Dim lzw_Filetext As String = "/Filter/LZWDecode"
        If returnInlineCode Then
            lzw_Filetext = "/F/LZW"
        End If
        Dim lzw_Array() As Byte = New Byte(0) {}
        Dim lzwCompr_Len As Integer
        Dim lzw_filterLen As Integer = Len(lzw_Filetext)
        If origRawLength > lzw_filterLen Then
        Else
            use_lzwCompression = False
        End If

        If use_lzwCompression Then
            modFileAPI.StreamFilter_LZW_CompressBytes(copy_of_imgRasterBytes, copy_of_imgRasterBytes.Length, lzw_Array, lzwCompr_Len, lzwComprValue, True)
        End If


        ' Each candidate's filter text length is added so that the choice also counts the
        ' dictionary overhead; the unfiltered raster in slot 0 carries none. This must run before
        ' the Int32.MaxValue assignments below, because adding to MaxValue would raise an
        ' OverflowException. Example: with 1000 raw bytes and width 200, a Flate output of 150
        ' bytes scores 150 + 19 = 169, and a G4 output of 120 bytes scores 120 + 55 = 175, so
        ' Flate wins.
        flate_DeflateArrayLen += flateFiletextLen
        runLengthArrayLen += runLengthFiletTextLen
        flateCompr_RunLengthArrayLen += flateCompr_RunLengthTextLen
        g4_compr_array_Len += g4FiletextLen
        flate_compr_G4_ArrayLen += flate_compr_G4_FiletextLen
        lzwCompr_Len += lzw_filterLen

        ' A disabled candidate gets Int32.MaxValue so it can never be the lowest. The raw length
        ' in slot 0 is always a finite contender, so some case below is always chosen.
        If use_Flate = False Then
            flate_DeflateArrayLen = Int32.MaxValue
        End If

        If use_G4 = False Then
            g4_compr_array_Len = Int32.MaxValue
        End If

        If use_flateComprAndGroup4 = False Then
            flate_compr_G4_ArrayLen = Int32.MaxValue
        End If

        If use_RunLength = False Then
            runLengthArrayLen = Int32.MaxValue
        End If

        If use_RunLengthAndFlate = False Then
            flateCompr_RunLengthArrayLen = Int32.MaxValue
        End If

        If use_lzwCompression = False Then
            lzwCompr_Len = Int32.MaxValue
        End If

        Dim filterCodeText As String = ""
        ' The slot order must match the Case numbers of the Select below. Reordering one without
        ' the other returns the wrong bytes under the wrong filter text.
        Dim compressionLengths(0 To 6) As Integer

        compressionLengths(0) = origRawLength
        compressionLengths(1) = g4_compr_array_Len
        compressionLengths(2) = flate_compr_G4_ArrayLen
        compressionLengths(3) = flate_DeflateArrayLen
        compressionLengths(4) = runLengthArrayLen
        compressionLengths(5) = flateCompr_RunLengthArrayLen
        compressionLengths(6) = lzwCompr_Len

        Select Case ArrayInt_GetLowestValueIndex(compressionLengths)

            Case 0
                'No filter: the raw (inverted) raster bytes
                ReDim compressedBytes(0 To copy_of_imgRasterBytes.Length - 1)
                Array.Copy(copy_of_imgRasterBytes, 0, compressedBytes, 0, copy_of_imgRasterBytes.Length)
            Case 1
                filterCodeText = g4Filetext
                compressedBytes = g4_compr_array
            Case 2
                filterCodeText = flate_compr_G4_filetext
                compressedBytes = flate_compr_G4_Array
            Case 3
                filterCodeText = flate_Filetext
                compressedBytes = flate_DeflateArray
            Case 4
                filterCodeText = runLengthFiletext
                compressedBytes = runLengthArray
            Case 5
                filterCodeText = flateCompr_RunLengthText
                compressedBytes = flateCompr_RunLengthArray
            Case 6
                filterCodeText = lzw_Filetext
                compressedBytes = lzw_Array
        End Select
        If compressedBytes.Length > 1 Then
            'PROCEED
        Else

        End If

        Return filterCodeText
    End Function

    Private Sub PDFobj_ArrayS_ShiftItemsRight(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal firstItemToShift As Integer)
        'Def: ArrayS_ShiftItemsRight
        Dim strArrayLowerBound As Integer = 0
        Dim strArrayUpperBound As Integer = -1
        ' UBound on a Nothing array throws. Swallowing that leaves the bounds at 0 and -1, which
        ' the next test treats as empty.
        On Error Resume Next
        strArrayLowerBound = LBound(strArray)
        strArrayUpperBound = UBound(strArray)
        On Error GoTo 0

        If strArrayUpperBound < strArrayLowerBound Then

            ' An empty or Nothing array becomes one empty slot, and nothing is shifted, whatever
            ' firstItemToShift is.
            ReDim strArray(0)
        Else

            ' The array grows by one slot only when the item count already fills it. The caller
            ' must keep strArrayItemCount at most the slot count and firstItemToShift between 0
            ' and the count.
            If (strArrayItemCount - 1 + strArrayLowerBound) >= strArrayUpperBound Then

                ReDim Preserve strArray(strArrayUpperBound + 1)
            End If

            Dim i As Integer
            ' The loop copies from the top down, so no item is overwritten before it has moved.
            ' Example: "a","c" with count 2 and first 1 becomes "a","","c".
            For i = strArrayItemCount - 1 To firstItemToShift Step -1
                strArray(i + 1) = strArray(i)
            Next i
            strArray(firstItemToShift) = ""
        End If
    End Sub

    ''' <summary>
    ''' Binary search over the first strArrayItemCount items, which must be sorted in ordinal order.
    ''' Returns the index of a match, or the index where the string would be inserted to keep the
    ''' order. Returns 0 for an empty array or a count below 1.
    ''' </summary>
    Private Function PDFobj_ArraySsorted_FindItemPos(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal strToFindPos As String) As Integer
        'replacement of objDocOutputTable_ItemFindPos(objDocOutputTable, itemCount, openDocRoot)
        'Def: StringCompare
        Dim strArrayLowerBound As Integer = 0
        Dim strArrayUpperBound As Integer = -1
        On Error Resume Next
        strArrayLowerBound = LBound(strArray)
        strArrayUpperBound = UBound(strArray)
        On Error GoTo 0

        If strArrayUpperBound < strArrayLowerBound Then
            Return 0
        End If

        If strArrayItemCount < 1 Then
            Return 0
        End If

        Dim LB As Integer = strArrayLowerBound
        Dim UB As Integer = strArrayItemCount - 1 + strArrayLowerBound
        Dim newPos As Integer
        Dim compareRes As Integer

        Do
            ' Since newPos is below UB whenever UB exceeds LB, each pass shrinks the range, so the
            ' loop ends.
            newPos = (UB + LB) >> 1
            compareRes = StrComp(strToFindPos, strArray(newPos), CompareMethod.Binary)

            Select Case compareRes
                Case 1

                    LB = newPos + 1
                    If (LB > UB) Then
                        newPos = LB
                        Exit Do
                    End If
                Case -1

                    ' UB becomes newPos rather than newPos - 1, because newPos may itself be the
                    ' insertion point. Example: in "b","d","f", looking for "e" ends at 2, looking
                    ' for "g" ends at 3, and looking for "a" ends at 0.
                    UB = newPos
                    If (UB = LB) Then
                        Exit Do
                    End If
                Case 0

                    Exit Do
            End Select
        Loop

        Return newPos
    End Function


    ''' <summary>
    ''' Returns the index of strToFind, or -1. The search always walks the array in ordinal order;
    ''' compMethod applies only to the final comparison. With CompareMethod.Text, a case-insensitive
    ''' match is found only if it sits at the ordinal insertion point.
    ''' </summary>
    Public Function PDFobj_ArraySsorted_FindItem(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal strToFind As String, Optional ByVal compMethod As CompareMethod = CompareMethod.Binary) As Integer
        'Def: PDFobj_ArraySsorted_FindItemPos, StringCompare
        Dim strArrayLowerBound As Integer = 0
        Dim strArrayUpperBound As Integer = -1
        On Error Resume Next
        strArrayLowerBound = LBound(strArray)
        strArrayUpperBound = UBound(strArray)
        On Error GoTo 0

        If strArrayUpperBound < strArrayLowerBound Then
            Return -1
        End If

        Dim strToFindPos As Integer
        strToFindPos = PDFobj_ArraySsorted_FindItemPos(strArray, strArrayItemCount, strToFind)

        ' A position equal to the item count means the string would go after the last item, so it
        ' cannot be a match.
        If strToFindPos < strArrayLowerBound Or strToFindPos > (strArrayItemCount - 1 + strArrayLowerBound) Then
            Return -1
        End If

        If StrComp(strArray(strToFindPos), strToFind, compMethod) = 0 Then
            Return strToFindPos
        Else
            Return -1
        End If
    End Function


End Module
