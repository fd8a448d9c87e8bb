' Decodes PDF stream bytes and finds and reads raw stream data from a PDF file for the document
' class. PDFreadFile_GetResourceStreamBytes asks PDFreadFile_GetResourceStreamStartPos where the
' data after the "stream" keyword begins, then reads exactly the stated length from that spot.
' PDFstream_DecodeBytes then runs the filter names and decode parameters in order over those
' bytes. Both reading functions open and close their own file handle unless the caller passes an
' open one, which they reuse and leave open.
Option Explicit On

Imports System.IO
Imports System.Security.Cryptography 'for md5 hash
Imports System.Web
Imports System.Numerics
Imports System.Runtime.Serialization.Formatters

Partial Public Module modPDFobj


    Partial Public Class PDFobj_Document : Implements IDisposable


        ''' <summary>
        ''' Each filter's output becomes the next filter's input, as the PDF filter chain requires.
        ''' Filter names this code does not know fall through and leave the bytes as they are.
        ''' theObj must be set when a non-Identity /Crypt filter appears, since its object number
        ''' and generation are read there.
        ''' </summary>
        Protected Friend Function PDFstream_DecodeBytes(ByRef streamFiltersStr As String, ByRef streamDecodeParmsStr As String,
        ByRef inpEncodedBytes() As Byte, ByRef outBytes() As Byte, theObj As PDFobj_Object, Optional allowPartialDecode As Boolean = False) As Boolean

            'note: degrades to identity in event of problems
            '   check error strings to check for proper decode

            'init common working vars
            Dim startLen As Int32 = inpEncodedBytes.Length
            ' Working copy, so input bytes stay untouched until a partial decode hands back the
            ' progress made so far.
            Dim startBytes(inpEncodedBytes.Length - 1) As Byte
            Array.Copy(inpEncodedBytes, 0, startBytes, 0, startBytes.Length)
            Dim resultLen As Int32
            Dim resultBytes() As Byte = CType(startBytes.Clone(), Byte())

            'process the list of filters
            Dim ctr As Int32
            Dim filtersList(0) As String
            ' Split leaves the text before the first slash in slot 0, so the loop shifts every
            ' name down one place and the ReDim drops the last slot. For example "[/A85 /Fl]"
            ' splits to "[", "A85 ", "Fl]", which becomes "A85 ", "Fl]" and is cleaned below to
            ' "/A85", "/Fl".
            filtersList = Split(streamFiltersStr, "/")
            If filtersList.Length > 0 Then
                For ctr = 0 To filtersList.Length - 1 - 1
                    filtersList(ctr) = filtersList(ctr + 1)
                Next
                ReDim Preserve filtersList(0 To filtersList.Length - 1 - 1)
            End If

            Dim decodeParms(0) As String
            ' The parameter list is split on dictionary ends and sized to match the filter count,
            ' so each filter index has a parameter slot, padded with empty strings or cut short.
            decodeParms = Split(streamDecodeParmsStr, ">>")
            ReDim Preserve decodeParms(0 To filtersList.Length - 1)

            'add custom string to deal with file encryption cases
            Dim hasCryptFilter As Boolean = False
            For ctr = 0 To filtersList.Length - 1
                filtersList(ctr) = PDFstr_CleanWhiteSpace(filtersList(ctr))
                filtersList(ctr) = Replace(filtersList(ctr), " ", "")
                filtersList(ctr) = Replace(filtersList(ctr), "]", "")
                filtersList(ctr) = Replace(filtersList(ctr), "[", "")
                filtersList(ctr) = Trim(filtersList(ctr))
                If Len(filtersList(ctr)) > 1 Then filtersList(ctr) = "/" & filtersList(ctr)
                decodeParms(ctr) = PDFstr_CleanWhiteSpace(decodeParms(ctr))
                decodeParms(ctr) = Replace(decodeParms(ctr), "]", "")
                decodeParms(ctr) = Replace(decodeParms(ctr), "[", "")
                decodeParms(ctr) = Trim(decodeParms(ctr))
                ' An empty slot becomes "<<", and every slot gets " >>", so each lookup below
                ' always sees a dictionary string and falls back to its default values.
                If decodeParms(ctr) = "" Then decodeParms(ctr) = "<<"
                decodeParms(ctr) = decodeParms(ctr) & " >>"

                If filtersList(ctr) = "/Crypt" Then hasCryptFilter = True
            Next ctr

            'apply any decryption
            If streamFiltersStr = "" Then
                resultLen = startBytes.Length
                resultBytes = New Byte(resultLen - 1) {}
                Array.Copy(startBytes, 0, resultBytes, 0, resultLen)
            End If
            'apply crypt filter
            If Not hasCryptFilter Then
                If IsInputEncrypted() Then
                    If Not IsNothing(theObj) Then
                        If theObj.prvInternalTypeEnum = PDFobjInternalType.Dict Then
                            Dim encodeStr As String = ""
                            Dim infoOffset As Long
                            Dim infoLength As Long
                            theObj.GetFileInfo(encodeStr, infoOffset, infoLength, 0, 0)
                        End If
                    End If
                End If
            End If

            'process the filter list
            For ctr = 0 To filtersList.Length - 1
                If decodeParms(ctr) <> "" Then decodeParms(ctr) = decodeParms(ctr)
                ' Defaults follow the PDF defaults: EarlyChange 1, Predictor 1 (none), Colors 1,
                ' Columns 1, BitsPerComponent 8.
                Dim earlyChange As String = PDFstr_GetResourceItemValue(decodeParms(ctr), "/EarlyChange", "1")
                Dim predictor As String = PDFstr_GetResourceItemValue(decodeParms(ctr), "/Predictor", "1")
                Dim colors As String = PDFstr_GetResourceItemValue(decodeParms(ctr), "/Colors", "1")
                Dim columns As String = PDFstr_GetResourceItemValue(decodeParms(ctr), "/Columns", "1")
                Dim bitspercomponent As String = PDFstr_GetResourceItemValue(decodeParms(ctr), "/BitsPerComponent", "8")
                ' Pixel width in bits passed to the predictor, for example 8 bits per component
                ' times 3 colors gives 24.
                Dim bitsperpixel As String = CInt(Val(bitspercomponent) * Val(colors))
                Dim zippredictor As String = ""
                Dim filtername As String = PDFstr_GetResourceItemValue(decodeParms(ctr), "/Name", "")
                Dim filterKey As String = filtersList(ctr)

                Select Case filterKey

                    Case "/CCITTFaxDecode", "/CCF"
                        ' Image codecs are not decoded here. With allowPartialDecode the ByRef
                        ' filter and parameter strings are rebuilt from this index onward, after
                        ' earlier slots were blanked at the end of their passes, and the input
                        ' becomes the bytes decoded so far, so a caller can keep the remaining
                        ' image filter. The function returns False and outBytes is not set.
                        If allowPartialDecode Then
                            streamFiltersStr = PDFstr_ValArray_FromStrings(filtersList, ctr, False)
                            streamDecodeParmsStr = PDFstr_DictArray_FromStrings(decodeParms, ctr, False)
                            inpEncodedBytes = startBytes
                        End If
                        Return False

                    Case "/DCTDecode", "/DCT"
                        If allowPartialDecode Then
                            streamFiltersStr = PDFstr_ValArray_FromStrings(filtersList, ctr, False)
                            streamDecodeParmsStr = PDFstr_DictArray_FromStrings(decodeParms, ctr, False)
                            inpEncodedBytes = startBytes
                        End If
                        Return False

                    Case "/JPXDecode"
                        If allowPartialDecode Then
                            streamFiltersStr = PDFstr_ValArray_FromStrings(filtersList, ctr, False)
                            streamDecodeParmsStr = PDFstr_DictArray_FromStrings(decodeParms, ctr, False)
                            inpEncodedBytes = startBytes
                        End If
                        Return False

                    Case "/JBIG2Decode"
                        If allowPartialDecode Then
                            streamFiltersStr = PDFstr_ValArray_FromStrings(filtersList, ctr, False)
                            streamDecodeParmsStr = PDFstr_DictArray_FromStrings(decodeParms, ctr, False)
                            inpEncodedBytes = startBytes
                        End If
                        Return False

                    Case "/ASCIIHexDecode", "/AHx"
                        ' Every byte filter follows the same pattern: decode startBytes into
                        ' resultBytes, then copy the result back into startBytes with a matching
                        ' startLen for the next filter.
                        modFileAPI.StreamFilter_AsciiHex_DecodeBytes(startBytes, startLen, resultBytes, resultLen)
                        startBytes = New Byte(resultLen - 1) {}
                        Array.Copy(resultBytes, 0, startBytes, 0, resultLen)
                        startLen = resultLen

                    Case "/ASCII85Decode", "/A85"
                        modFileAPI.StreamFilter_Ascii85_DecodeBytes(startBytes, startLen, resultBytes, resultLen)
                        startBytes = New Byte(resultLen - 1) {}
                        Array.Copy(resultBytes, 0, startBytes, 0, resultLen)
                        startLen = resultLen

                    Case "/LZWDecode", "/LZW"
                        ' LZW runs with a 12-bit maximum code width and the early code-change
                        ' option on only when EarlyChange is "1".
                        modFileAPI.StreamFilter_LZW_DecompressBytes(startBytes, startLen, resultBytes, resultLen, 12, earlyChange = "1")
                        startBytes = New Byte(resultLen - 1) {}
                        Array.Copy(resultBytes, 0, startBytes, 0, resultLen)
                        startLen = resultLen

                    Case "/FlateDecode", "/Fl"
                        modFileAPI.StreamFilter_Deflate_DecompressBytes(startBytes, startLen, resultBytes, resultLen)
                        startBytes = New Byte(resultLen - 1) {}
                        Array.Copy(resultBytes, 0, startBytes, 0, resultLen)
                        startLen = resultLen

                    Case "/RunLengthDecode", "/RL"
                        modFileAPI.StreamFilter_RunLength_DecompressBytes(startBytes, startLen, resultBytes, resultLen)
                        startBytes = New Byte(resultLen - 1) {}
                        Array.Copy(resultBytes, 0, startBytes, 0, resultLen)
                        startLen = resultLen

                    Case "/Crypt"
                        zippredictor = decodeParms(ctr)
                        ' The /Identity crypt filter leaves the bytes as they are. Any other name
                        ' decrypts with the object's number and generation and the document's
                        ' input decryption info.
                        If filtername = "/Identity" Then
                        Else
                            CryptBytes(decodeParms(ctr), startBytes, resultBytes, theObj.objID, theObj.objGen, inputDecryptioninfo, False, True)
                            resultLen = resultBytes.Length
                            startBytes = New Byte(resultLen - 1) {}
                            Array.Copy(resultBytes, 0, startBytes, 0, resultLen)
                            startLen = resultLen
                        End If

                    Case "[", "]"

                End Select

                'apply any bytewise predictors
                If CInt(Val(predictor)) > 1 Then
                    modFileAPI.StreamFilter_DeDifferenceBytes(startBytes, resultBytes, CInt(Val(columns)), CInt(Val(bitsperpixel)), CInt(Val(predictor)))
                    resultLen = resultBytes.Length
                    startBytes = New Byte(resultLen - 1) {}
                    Array.Copy(resultBytes, 0, startBytes, 0, resultLen)
                    startLen = resultLen
                End If

                ' Blanking the handled slot is what lets a later partial decode rebuild only the
                ' filters still pending.
                decodeParms(ctr) = ""
                filtersList(ctr) = ""
            Next ctr

            outBytes = resultBytes
            Return True
        End Function


        ''' <summary>
        ''' Returns in streamFilePos the position where the stream data starts, and True only when
        ''' the "stream" keyword appears within 10 characters after the end of the object's
        ''' dictionary. streamLength is used to look for "endstream" just after the data.
        ''' </summary>
        Private Function PDFreadFile_GetResourceStreamStartPos(pdfFileName As String, pdfResourceOffset As Long, streamLength As Int32,
    ByRef streamFilePos As Long, openFileNumber As Long) As Boolean

            streamFilePos = -1
            Dim fileNum As Long

            If openFileNumber < 1 Then
                FileNum_OpenBINARY_ReadOnly(pdfFileName, fileNum, 100000)
            Else
                fileNum = openFileNumber
            End If

            Dim fileBuff As New PDFobj_FileBuffer(pdfFileName, fileNum, 20000, Nothing) 'read a big blob for performance
            Dim startLoc As Long
            Dim workStr As String = ""

            ' Skips the object header, then finds where the dictionary ends so the search for
            ' "stream" starts right after it.
            startLoc = PDFreadFile_SkipObjectHeader(pdfFileName, pdfResourceOffset, fileBuff, fileNum)

            workStr = PDFreadFile_ReadItem(pdfFileName, startLoc, fileBuff, fileNum)
            Dim streamInfoDictStartLoc As Long = startLoc
            Dim hasDictDelimiters As Boolean = False
            If Left(workStr, 2) = "<<" Then hasDictDelimiters = True

            Dim dictEndLoc As Long = PDFreadFile_FindEndOfItem(pdfFileName, startLoc, fileBuff, fileNum, True)

            Dim dictStr As String = ""
            FileNum_Binary_GetString(fileNum, dictEndLoc + 1, 10, dictStr)
            Dim foundStrmKey As Boolean = False
            Dim strmKeyLoc As Int32 = InStr(1, dictStr, "stream", CompareMethod.Binary)

            If strmKeyLoc <> 0 Then
                ' Points at the "s" of "stream", then moves 7 places past the six letters and one
                ' end-of-line byte. Worked example: dict end 100, dictStr "\nstream\r\n" puts the
                ' keyword at 102 and the position at 109. The two bytes at 108 and 109 are CR LF,
                ' so the data starts at 110.
                streamFilePos = dictEndLoc + 1 + strmKeyLoc - 1
                streamFilePos += 7 'skip over the length of the "stream key"
                Dim tempStr As String = ""
                FileNum_Binary_GetString(fileNum, streamFilePos - 1, 2, tempStr)
                If tempStr = vbCrLf Then
                    streamFilePos += 1
                Else
                    ' With a single end-of-line byte, this checks whether "endstream" sits one
                    ' byte past the stated data length. If it does, the start stays where it is.
                    FileNum_Binary_GetString(fileNum, streamFilePos + streamLength + 1, 9, tempStr)

                    If tempStr <> "endstream" Then
                        ' If only "ndstream" is found, the end-of-line after "stream" and the last
                        ' data byte decide whether the start stays or moves back one byte. Any
                        ' other text moves the start forward one byte.
                        If tempStr.StartsWith("ndstream") Then
                            'a fix for Bluebeam files that incorrectly write "endstream" as "ndstream"
                            Dim testCRLF As String = ""
                            FileNum_Binary_GetString(fileNum, streamFilePos + streamLength - 1, 1, testCRLF)
                            If Mid(dictStr, strmKeyLoc + 6, 1) = vbLf AndAlso testCRLF <> vbLf Then
                                streamFilePos = streamFilePos
                            Else
                                streamFilePos -= 1
                            End If
                        Else
                            streamFilePos += 1
                        End If
                    End If
                End If
                foundStrmKey = True
            Else
                foundStrmKey = False
            End If

            ' Only a handle opened here is closed. A caller's handle stays open.
            If openFileNumber < 1 Then FileNum_Close(fileNum)
            Return foundStrmKey
        End Function

        ''' <summary>
        ''' A zero length gives an empty array and True without touching the file, and a negative
        ''' length gives False. Otherwise streamBytes is filled with exactly streamLength bytes from
        ''' the located start.
        ''' </summary>
        Protected Friend Function PDFreadFile_GetResourceStreamBytes(pdfFileName As String, pdfResourceOffset As Long,
        streamLength As Int32, ByRef streamBytes() As Byte, Optional openFileNumber As Long = -1) As Boolean
            'read the stream value from the resource
            '   stream values are preceded by stream tag

            Dim result As Boolean
            Dim streamStartPos As Long
            If streamLength = 0 Then
                ReDim streamBytes(-1)
                Return True
            End If

            If streamLength < 0 Then Return False

            result = PDFreadFile_GetResourceStreamStartPos(pdfFileName, pdfResourceOffset, streamLength, streamStartPos, openFileNumber)
            If result Then
                If File.Exists(pdfFileName) Then
                    Dim fileLength As Long = New FileInfo(pdfFileName).Length
                    ' Positions are treated as 1-based, so a 1000-byte file with data starting at
                    ' 990 allows at most 11 bytes. Longer lengths are rejected before any read.
                    If streamStartPos < 0 OrElse CLng(streamLength) > fileLength - streamStartPos + 1 Then Return False
                End If
                ReDim streamBytes(0 To streamLength - 1)
                Dim fileNum As Long = openFileNumber
                If openFileNumber < 1 Then FileNum_OpenBINARY_ReadOnly(pdfFileName, fileNum, 100000)
                Dim readOk As Boolean = FileNum_Binary_GetBytes(fileNum, streamStartPos, streamLength, streamBytes)
                If openFileNumber < 1 Then FileNum_Close(fileNum)
                Return readOk
            Else
                Return False
            End If
        End Function

    End Class

End Module
