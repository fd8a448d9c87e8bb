' Helpers for building and reading PDF objects in four groups: inserting into a sorted string
' array, choosing the smallest stream encoding, reading objects out of an object stream, and
' classifying PDF value strings. The two encoding selectors work the same way. Each runs the
' enabled encoders, adds the length of the dictionary text that each encoder needs to its byte
' count, and forces disabled candidates to Integer.MaxValue. ArrayInt_GetLowestValueIndex then
' picks the winner, and ties go to the earliest entry. The object-stream readers split the
' stream's leading text into "objnum offset" tokens and add valFirst to each offset. The Is*
' classifiers depend on the shared PDFread_SpaceChars table, which must be filled before they are
' called.
Imports System.IO
Imports System.Text
Imports System.Windows.Media

Partial Module PDFobjFunctions


    ''' <summary>
    ''' Inserts strItemToAdd so that the first dstItemCount entries stay in ascending order, and
    ''' grows or creates dstArray as needed. The return value is the slot index, or -1 when the item
    ''' is empty or a rejected duplicate. For example, inserting "b" into {"a","c"} returns 1, and
    ''' the array becomes {"a","b","c"}.
    ''' </summary>
    Public Function PDFobj_ArraySsorted_AddItem(ByRef dstArray As String(), _
                                                ByRef dstItemCount As Integer, _
                                                ByVal strItemToAdd As String, _
                                                ByVal NoDupesAllowed As Boolean) As Integer
        ' strItemToAdd goes "before" the entry at this index
        ' returns  -1  if duplicate found
        ' returns >=0  if success, and the index that the item is returned at (all upper values move up by 1)
        Dim lowIdx As Integer = 0
        ' The -1 default makes a Nothing array look empty (highIdx < lowIdx) when UBound fails
        ' below.
        Dim highIdx As Integer = -1
        Dim idx As Integer
        Dim i As Integer

        ' LBound and UBound throw on a Nothing array, so errors are suppressed here and the
        ' default bounds are kept.
        On Error Resume Next
        lowIdx = LBound(dstArray)
        highIdx = UBound(dstArray)
        On Error GoTo 0

        ' An empty item returns the same -1 as a duplicate, so callers cannot tell the two cases
        ' apart.
        If Len(strItemToAdd) = 0 Then
            Return -1
        End If

        ' For an empty or Nothing array, a new one-element array is built and the count reset to
        ' 1, whatever dstItemCount held before.
        If highIdx < lowIdx Then
            ReDim dstArray(0)
            dstArray(0) = strItemToAdd
            dstItemCount = 1
            Return 0
        End If

        ' The search result is the insertion point. The duplicate test below assumes that an equal
        ' entry, if one exists, sits at this index.
        idx = PDFobj_ArraySsorted_FindItemPos(dstArray, dstItemCount, strItemToAdd)
        If NoDupesAllowed Then
            ' The index is checked against the array's physical bounds rather than dstItemCount
            ' before it is read, because the insertion point can be one past the last slot.
            If idx <= highIdx AndAlso _
               idx >= lowIdx Then
                ' Binary comparison makes duplicates case-sensitive, so "Abc" and "abc" can both
                ' be stored.
                If StrComp(dstArray(idx), strItemToAdd, CompareMethod.Binary) = 0 Then
                    Return -1
                End If
            End If
        End If

        ' The shift opens slot idx. The new item is written into it and the count bumped only
        ' after the shift, so the shift works on the old count.
        PDFobj_ArrayS_ShiftItemsRight(dstArray, dstItemCount, idx)
        dstArray(idx) = strItemToAdd
        dstItemCount = dstItemCount + 1

        ' Sanity pass over the stored items: any adjacent pair out of order raises
        ' modFileAPIException instead of returning a corrupted index.
        If dstItemCount > 1 Then
            For i = 1 To dstItemCount - 1
                If dstArray(i) < dstArray(i - 1) Then
                    Throw New modFileAPIException("dstArray(i) < dstArray(i-1)")
                End If
            Next
        End If

        Return idx
    End Function

    ''' <summary>
    ''' Returns the index of the first strictly smallest value below Integer.MaxValue. For example,
    ''' {100, 80, 80} gives 1 because ties keep the earliest. An empty array, or one that is all
    ''' MaxValue, gives -1, which matches no Case in the selectors, so they then return an empty
    ''' filter and leave compressedBytes as the caller passed it.
    ''' </summary>
    Private Function ArrayInt_GetLowestValueIndex(ByRef inpArray As Integer()) As Integer
        Dim i As Integer
        Dim minVal As Integer
        Dim minIdx As Integer

        ' Starting at MaxValue with index -1 means a candidate forced to MaxValue can never be
        ' chosen.
        minVal = Integer.MaxValue : minIdx = -1
        For i = 0 To inpArray.Length - 1
            If inpArray(i) < minVal Then
                minIdx = i
                minVal = inpArray(i)
            End If
        Next

        Return minIdx
    End Function

    ''' <summary>
    ''' Converts each character to one byte through Asc. CByte raises OverflowException if Asc
    ''' yields a code above 255.
    ''' </summary>
    Public Sub PDFstream_ArrayB_FromString(ByRef inpString As String, ByRef retByteArray As Byte(), ByRef retNumBytes As Integer)
        Dim iPos As Integer
        Dim cTemp As Char

        ' retNumBytes is the authoritative count. For empty input it is 0 while the array still
        ' has one element.
        retNumBytes = inpString.Length

        If retNumBytes = 0 Then
            ReDim retByteArray(0)
            Return
        End If

        ReDim retByteArray(retNumBytes - 1)

        ' Mid is 1-based, so character iPos goes to byte iPos - 1.
        For iPos = 1 To retNumBytes
            cTemp = CChar(Mid(inpString, iPos, 1))
            retByteArray(iPos - 1) = CByte(Asc(cTemp))
        Next
    End Sub

    ''' <summary>
    ''' String wrapper around the byte selector: it converts the text to bytes, picks the best
    ''' encoding (never in xref-stream mode), and turns the chosen bytes back into a string.
    ''' </summary>
    Public Function PDFstream_GetBestDataCompressionFilter_String(ByVal dataBytes As String, _
                                                                  ByRef compressedBytes As String, _
                                                                  Optional ByVal dataWidth As Integer = 0, _
                                                                  Optional ByRef retFilterValue As String = "", _
                                                                  Optional ByRef retDecodeParmsValue As String = "") _
                                                                  As String
        Dim byteData As Byte()
        Dim cmprData As Byte()
        Dim retStr As String

        ' An empty string gives ReDim byteData(-1), a zero-length array, which the byte selector
        ' returns unchanged with an empty filter.
        ReDim byteData(dataBytes.Length - 1)
        PDFstr_ToBytes(dataBytes, byteData, -1)
        ReDim cmprData(0)

        retStr = PDFstream_GetBestDataCompressionFilter_Bytes(byteData, _
                                                              cmprData, _
                                                              dataWidth, _
                                                              retFilterValue, _
                                                              retDecodeParmsValue, _
                                                              False)
        ' Converts the whole winning array, so the string's length follows cmprData.Length, not
        ' any separate length count.
        compressedBytes = ArrayB_GetString(cmprData, 0, cmprData.Length)

        Return retStr
    End Function

    ''' <summary>
    ''' Tries the enabled encoders on dataBytes, charges each one the length of its /Filter and
    ''' /DecodeParms text, and returns the cheapest. The return value is the full dictionary
    ''' fragment, for example "/Filter/FlateDecode", or "" when raw data wins. compressedBytes
    ''' receives the winning bytes, and retFilterValue and retDecodeParmsValue receive the two
    ''' halves of the fragment. dataBytes is ByRef and is padded, then cut back to its original
    ''' length, during the call.
    ''' </summary>
    Public Function PDFstream_GetBestDataCompressionFilter_Bytes(ByRef dataBytes As Byte(), _
                                                                 ByRef compressedBytes As Byte(), _
                                                                 Optional ByVal dataWidth As Integer = 0, _
                                                                 Optional ByRef retFilterValue As String = "", _
                                                                 Optional ByRef retDecodeParmsValue As String = "", _
                                                                 Optional ByVal dataIsXrefStream As Boolean = False) _
                                                                 As String
        Dim useFlate, useFilterFlate As Boolean
        Dim useFilterFlatePNG As Boolean
        Dim useFilterLZW As Boolean
        Dim dataLen As Integer
        Dim filterFlate As String

        Dim filterFlateBytes As Byte()
        Dim filterFlateLen As Integer
        Dim filterFlateLen_Header As Integer


        Dim filterLZW As String

        Dim filterLZWBytes As Byte()
        Dim filterLZWLen As Integer
        Dim filterLZWLen_Header As Integer

        Dim filterFlatePNG_Parms As String

        Dim filterFlatePNG_Bytes As Byte()
        Dim filterFlatePNG_Codes As Byte()
        Dim filterFlatePNG_Len As Integer
        Dim filterFlatePNG_Len_Header As Integer

        Dim filterFlatePNG As String

        Dim filterFlatePNG2_Bytes As Byte()
        Dim filterFlatePNG2_Codes As Byte()
        Dim filterFlatePNG2_Len As Integer
        Dim filterFlatePNG2_Len_Header As Integer
        Dim bytesAreCorrectWidth As Boolean
        Dim outFilterVal As String

        Dim codeLens() As Integer
        Dim lowIdx As Integer

        ' Both side outputs are cleared first, so every exit path, including the empty-input
        ' return, leaves them defined.
        retFilterValue = ""
        retDecodeParmsValue = ""

        '  if zero-length input then can't compress anything...
        If dataBytes.Length = 0 Then
            ' ReDim to -1 gives a zero-length array, so empty input returns an empty output and an
            ' empty filter.
            ReDim compressedBytes(dataBytes.Length - 1)
            Array.Copy(dataBytes, 0, compressedBytes, 0, dataBytes.Length)
            Return ""
        End If

        ' As written, plain Flate is the only candidate enabled. Every other candidate keeps its
        ' False flag and is later priced at Integer.MaxValue.
        useFlate = True
        useFilterLZW = False
        useFilterFlatePNG = False
        useFilterFlate = False
        If dataIsXrefStream Then
            '  LZW is worse than Flate for everything
            useFilterLZW = False

            useFlate = True
        End If

        ' The original length is saved because dataBytes may be padded below. It is used for the
        ' raw candidate's cost and to restore the array afterwards.
        dataLen = dataBytes.Length

        '
        '  got FLATE result -- should be very good
        '
        filterFlate = "/Filter/FlateDecode"

        ' Placeholder one-element array, replaced by the encoder's output when Flate runs.
        ReDim filterFlateBytes(0)
        ' The header cost is the length of the dictionary text, 19 characters for
        ' "/Filter/FlateDecode". Data no longer than that skips Flate, since it cannot gain.
        filterFlateLen_Header = Len(filterFlate)
        If dataLen <= filterFlateLen_Header Then
            useFlate = False
        End If
        If useFlate Then
            ' The byte count is returned separately in filterFlateLen. That count, not the array
            ' length, is what enters the comparison.
            StreamFilter_Deflate_CompressBytes(dataBytes, dataBytes.Length, filterFlateBytes, filterFlateLen)
        End If

        '
        '  got LZW result -- bad
        '
        filterLZW = "/Filter/LZWDecode"

        ' Same pattern as Flate, but LZW compresses only when useFilterLZW is set. Otherwise its
        ' length stays 0 and is later priced at MaxValue.
        ReDim filterLZWBytes(0)
        filterLZWLen_Header = Len(filterLZW)
        If dataLen <= filterLZWLen_Header Then
            useFilterLZW = False
        End If
        If useFilterLZW Then
            ' The 12 and True arguments are passed through unchanged to the LZW encoder.
            StreamFilter_LZW_CompressBytes(dataBytes, dataBytes.Length, filterLZWBytes, filterLZWLen, 12, True)
        End If

        '
        '  got FLATE w/ PNG filter result
        '
        bytesAreCorrectWidth = False
        If True Then
            '  calculate dataWidth parameter correctly
            If dataWidth = 0 OrElse dataBytes.Length Mod dataWidth <> 0 Then
                '
                '  if dataWidth not specified, try using width of one...for performing PNG filtering
                '    or...
                '  if total data length is NOT clean multiple of dataWidth, need to fix
                '
                dataWidth = dataBytes.Length

                ' When no usable width is given, the data is treated as a square grid. The side is
                ' the ceiling of the square root, and the last row is padded. For example, 10
                ' bytes give sqrt ≈ 3.16, CInt gives 3, the side is bumped to 4, and 16 - 10 = 6
                ' pad bytes are added.
                Dim dataWidthSqrt As Double = Math.Sqrt(dataBytes.Length)
                ' CInt rounds to nearest, so the comparison below turns it into a ceiling. For 14
                ' bytes, sqrt ≈ 3.74 rounds to 4 and stays 4. For 9 bytes, sqrt is exactly 3 and
                ' no padding is needed.
                Dim dataWidthWhole As Integer = CInt(Math.Sqrt(dataBytes.Length))
                If dataWidthSqrt > dataWidthWhole Then
                    dataWidthWhole = dataWidthWhole + 1
                End If
                Dim extraBytesNeeded As Integer = 0
                extraBytesNeeded = (dataWidthWhole * dataWidthWhole) - dataBytes.Length
                ' dataWidth was just set to the full length, so the Mod test holds for any
                ' non-empty input and the padding branch is taken.
                If bytesAreCorrectWidth OrElse dataBytes.Length Mod dataWidth = 0 Then
                    ' ReDim Preserve allocates a new array and binds it to the caller's ByRef
                    ' variable. It is cut back to dataLen before the costs are compared.
                    ReDim Preserve dataBytes(dataLen - 1 + extraBytesNeeded)
                    Dim jj As Integer
                    For jj = dataLen To dataBytes.Length - 1
                        ' Padding uses space bytes (32) to fill the grid.
                        dataBytes(jj) = 32 ' " "
                    Next
                    dataWidth = dataWidthWhole
                Else
                    useFilterFlatePNG = False
                    useFilterFlate = False
                End If
            Else
                '  data length is correct...
            End If

            ' The Predictor 2 variant uses the derived grid width as Columns. It is computed only
            ' when useFilterFlate is True.
            filterFlatePNG_Parms = "/Filter/FlateDecode" & _
                                   "/DecodeParms<</Columns " & CStr(dataWidth) & "/Predictor 2>>"
            ReDim filterFlatePNG_Bytes(0)
            ReDim filterFlatePNG_Codes(0)
            ' Each candidate is charged its own header length, which grows with the digits in
            ' Columns.
            filterFlatePNG_Len_Header = Len(filterFlatePNG_Parms)
            If dataLen <= filterFlatePNG_Len_Header Then
                useFilterFlate = False
            End If
            If useFilterFlate Then
                ' The differencing runs on the padded grid, so the encoded length reflects whole
                ' rows.
                ArrayB_PerformDifferencing_Horz(dataBytes, filterFlatePNG_Bytes, dataWidth, 8)
                StreamFilter_Deflate_CompressBytes(filterFlatePNG_Bytes, filterFlatePNG_Bytes.Length, filterFlatePNG_Codes, filterFlatePNG_Len)
            End If
        End If

        ' The Predictor 15 fragment is built outside the block because its header length is needed
        ' whether or not the candidate runs.
        filterFlatePNG = "/Filter/FlateDecode" & _
                         "/DecodeParms<</Columns " & CStr(dataWidth) & "/Predictor 15>>"

        ReDim filterFlatePNG2_Bytes(0)
        ReDim filterFlatePNG2_Codes(0)
        filterFlatePNG2_Len_Header = Len(filterFlatePNG)
        If dataLen <= filterFlatePNG2_Len_Header Then
            useFilterFlatePNG = False
        End If
        If useFilterFlatePNG Then
            ArrayB_PerformDifferencing_PNG(dataBytes, filterFlatePNG2_Bytes, dataWidth, 8)
            ' When the width is unknown or a single row spans all the data, this candidate is
            ' disqualified. Setting it to MaxValue minus its header means adding the header back
            ' gives exactly MaxValue, with no integer overflow.
            If dataWidth = 0 Or dataWidth = dataLen Then
                filterFlatePNG2_Len = Integer.MaxValue - filterFlatePNG2_Len_Header
            Else
                StreamFilter_Deflate_CompressBytes(filterFlatePNG2_Bytes, filterFlatePNG2_Bytes.Length, filterFlatePNG2_Codes, filterFlatePNG2_Len)
            End If
        End If

        '  truncate byte array to minimum size
        '    - so that it's located at reference point in stream
        ReDim Preserve dataBytes(dataLen - 1)

        '
        '  estimate byte lengths of best tokens, including stream descriptions
        '
        filterFlateLen = filterFlateLen + filterFlateLen_Header
        ' Each candidate's cost is its encoded byte count plus its dictionary text. The raw
        ' candidate (dataLen) is charged no header. For example, 600 raw bytes against Flate at
        ' 500 + 19 = 519 chooses Flate.
        filterFlatePNG_Len = filterFlatePNG_Len + filterFlatePNG_Len_Header
        filterFlatePNG2_Len = filterFlatePNG2_Len + filterFlatePNG2_Len_Header
        filterLZWLen = filterLZWLen + filterLZWLen_Header

        ' /ASCII85Decode
        ' /ASCIIHexDecode
        ' /RunLengthDecode

        '
        '  consider the lengths of all the other compression methods
        '    - if all those are larger than straight-up raw ASCII, then raw is best
        '
        If Not useFlate Then
            ' Disabled candidates are forced to MaxValue after the header addition, so they can
            ' never be the strict minimum.
            filterFlateLen = Integer.MaxValue
        End If
        If Not useFilterFlate Then
            filterFlatePNG_Len = Integer.MaxValue
        End If
        If Not useFilterFlatePNG Then
            filterFlatePNG2_Len = Integer.MaxValue
        End If

        If Not useFilterLZW Then
            filterLZWLen = Integer.MaxValue
        End If

        '
        '  return bar output
        '    - compressedBytes primary result
        '    - retFilterValue/retDecodeParmsValue secondary results
        '
        '    /Filter/xyz<</param val/param val>>    if single filter
        '    /Filter[/x1/x2/x3]/DecodeParms[<</param val>>null<</param val>>]     if multiple filters
        '
        '    -- we always generate output using single filter...so use simplest form
        '  we output only lowest-cost byte array
        '
        outFilterVal = ""

        ' The order of this array fixes the Case numbers below and breaks ties. Raw data comes
        ' first, so 40 raw bytes against Flate at 21 + 19 = 40 keeps the raw bytes.
        codeLens = New Integer() {dataLen, filterFlateLen, _
                                  filterFlatePNG_Len, filterFlatePNG2_Len, _
                                  filterLZWLen}
        ' A -1 result, which needs every cost at MaxValue, matches no Case. compressedBytes then
        ' stays as passed in and the filter is "".
        Select Case ArrayInt_GetLowestValueIndex(codeLens)
            Case 0
                '
                '  input bytes are best (unchanged)
                '
                ReDim compressedBytes(dataBytes.Length - 1)
                ' The copy is taken from dataBytes after it was cut back, so padding never reaches
                ' the raw output.
                Array.Copy(dataBytes, 0, compressedBytes, 0, dataBytes.Length)
            Case 1
                '
                '  flate is best
                '
                outFilterVal = filterFlate
                ' The encoder's array is handed over by reference, not copied. Its length may
                ' differ from the counted filterFlateLen.
                compressedBytes = filterFlateBytes
            Case 2
                '
                '  flate with horizontal differencing (predictor 2) is best
                '
                outFilterVal = filterFlatePNG_Parms
                compressedBytes = filterFlatePNG_Codes
            Case 3
                '
                '  flate with PNG differencing (predictor 15) is best
                '
                outFilterVal = filterFlatePNG
                compressedBytes = filterFlatePNG2_Codes
            Case 4
                '
                '  LZW is best
                '
                outFilterVal = filterLZW
                compressedBytes = filterLZWBytes
        End Select
        If compressedBytes.Length <= 1 Then
            compressedBytes = compressedBytes
        End If

        ' Splits the chosen fragment at "/DecodeParms". For
        ' "/Filter/FlateDecode/DecodeParms<</Columns 4/Predictor 2>>", the filter becomes
        ' "/FlateDecode" and the parms become "<</Columns 4/Predictor 2>>".
        lowIdx = InStr(1, outFilterVal, "/DecodeParms", CompareMethod.Binary)
        If lowIdx > 0 Then
            retFilterValue = Left(outFilterVal, lowIdx - 1)
            ' Mid from 1 + Len("/Filter") drops the 7-character "/Filter" prefix, keeping the
            ' filter name with its leading slash.
            retFilterValue = Trim(Mid(retFilterValue, 1 + Len("/Filter")))

            retDecodeParmsValue = Trim(Mid(outFilterVal, lowIdx + Len("/DecodeParms")))
        Else
            ' With no parameters the whole fragment is the filter. An empty fragment (raw data
            ' won) yields empty strings for both outputs.
            retFilterValue = Trim(Mid(outFilterVal, 1 + Len("/Filter")))
            retDecodeParmsValue = ""
        End If

        Return outFilterVal

    End Function

    ' /Filter/DCTDecode                               jpg - best
    ' /Filter[/FlateDecode/JPXDecode]                 jpg2 - pretty-good (maybe because this 
    ' /Filter[/FlateDecode/DCTDecode]                 jpg - pretty-good (better, because jpg)
    ' /Filter/JPXDecode                               jpg2 - pretty-good (maybe because this 
    ' /Filter/FlateDecode                             gif
    ' /Filter/LZWDecode                               gif
    ' /Filter[/FlateDecode/RunLengthDecode]           gif, bmp
    ' /Filter/RunLengthDecode                         gif, bmp

    ' filter options:
    '  /DecodeParms<</Columns 56/Predictor 2>>
    '  /DecodeParms<</Columns 56/Predictor 15/Colors 1>>
    '  /DecodeParms<</Columns 56/Predictor 15>>
    ' "Predictor 2"  algorithm:   X  = baseline
    '                             X' = baseline 
    '                             encode "X - X'"  for every value
    ' "Predictor 15" algorithm:  scan-line-based

    Private Function PDFstream_GetBestImageCompressionFilter_GrayOrColor(ByRef imgBytes As Byte(), _
                                                                         ByRef compressedBytes As Byte(), _
                                                                         ByVal imgWidth As Integer, _
                                                                         ByVal imgHeight As Integer, _
                                                                         ByVal imgBPP As Integer, _
                                                                         ByVal imgDataIsJPEG As Boolean) As String

        ' Only plain Flate starts enabled. Every other flag is False, so those candidates are
        ' priced at MaxValue unless a flag is changed here.
        Dim useFlate As Boolean = True
        Dim useFilter_flatehorz As Boolean = False
        Dim useFilter_png As Boolean = False
        Dim useFilter_rle As Boolean = False
        Dim useFilter_flaterle As Boolean = False
        Dim useFilter_jpx As Boolean = False
        Dim useFilter_flatejpx As Boolean = False
        Dim useFilterLZW As Boolean = False
        Dim useFilterLZWhorz As Boolean = False
        Dim dataLen As Integer

        Dim filterJPEG As String
        Dim lenJPEGhead As Integer
        Dim dataJPEG As Byte()

        Dim filterJPXdecode As String
        Dim datJPXdecode As Byte()
        Dim lenJPXdecode As Integer
        Dim lenJPXhead As Integer

        Dim filterJPXstr As String
        Dim datJPXstr As Byte()
        Dim lenJPXstr As Integer
        Dim lenJPXstrhead As Integer

        Dim filterFlateStr As String
        Dim datFlate As Byte()
        Dim lenFlate As Integer
        Dim lenFlateHead As Integer

        Dim filterLZWstr As String
        Dim datLZW As Byte()
        Dim lenLZW As Integer
        Dim lenLZWhead As Integer

        Dim filterLZWPNGstr As String
        Dim datLZWpng As Byte()
        Dim datLZWpngCodes As Byte()
        Dim lenLZWpng As Integer
        Dim lenLZWpngHeader As Integer

        Dim flateBaseStr As String
        Dim datFlateBase As Byte()
        Dim flateDatLen As Integer
        Dim flateBaseLng As Integer

        Dim filterFlateHorzStr As String
        Dim datFlateHorz As Byte()
        Dim datFlateHorzCodes As Byte()
        Dim lenFlateHorz As Integer
        Dim lenFlateHorzHead As Integer

        Dim filterFlatePNGstr As String
        Dim datFlatePNG As Byte()
        Dim datFlatePNGcodes As Byte()
        Dim lenFlatePNG As Integer
        Dim lenFlatePNGhead As Integer

        Dim filterRLEstr As String
        Dim datRLE As Byte()
        Dim lenRLE As Integer
        Dim lenRLEhead As Integer

        Dim filterFlateRLEstr As String
        Dim datFlate_RLE As Byte()
        Dim lenFlate_RLE As Integer
        Dim lenFlate_RLEhead As Integer

        Dim outFilterVal As String
        Dim codeLens() As Integer

        ' These receive the decoded image's real width, height, stride and pixel format. They are
        ' filled only on the JPEG path with bits per pixel at 8 or below.
        Dim imgWidthWid As Integer = Nothing
        Dim imgHeightWid As Integer = Nothing
        Dim imgStrideWid As Integer = Nothing
        Dim imgPixFormatWid As PixelFormat = Nothing

        ' Raw cost starts as the input length. On the JPEG decode path it also gets the DCTDecode
        ' header, so keeping the original JPEG is priced fairly against re-encoding.
        dataLen = imgBytes.Length
        ReDim dataJPEG(0)

        filterJPEG = "/Filter/DCTDecode"
        lenJPEGhead = Len(filterJPEG)

        '
        '  do JPK and JPX on JPG2000 codestream if applicable
        '    - disable JPX encoder right now
        '
        filterJPXdecode = "/Filter/JPXDecode"
        ReDim datJPXdecode(0)
        lenJPXhead = Len(filterJPXdecode)
        filterJPXstr = "/Filter[/FlateDecode/JPXDecode]"
        ReDim datJPXstr(0)
        lenJPXstrhead = Len(filterJPXstr)

        '
        '  if data is JPEG, then pixels will be replaced with bytes resulting from
        '    decoding JPEG bytes
        '
        filterFlateStr = "/Filter[/FlateDecode/DCTDecode]"
        ' For 32 bits per pixel (four components), both JPEG fragments get a Decode array that
        ' maps each component from 1 to 0, inverting all four.
        If imgBPP = 32 Then
            filterFlateStr &= "/Decode[1 0 1 0 1 0 1 0]"
            filterJPEG &= "/Decode[1 0 1 0 1 0 1 0]"
        End If

        '
        '  got FLATE result -- should be very good
        '
        ReDim datFlate(0)
        lenFlateHead = Len(filterFlateStr)

        ' JPEG input above 8 bits per pixel is kept as JPEG, either raw or Flate-wrapped. At 8
        ' bits or below it is decoded to pixels and those are compressed instead.
        If imgDataIsJPEG Then
            If imgBPP > 8 Then
                ' test JPEG header for grayscale
                Dim isGrayScale As Boolean = False
                ' The JPEG bytes are copied into a stream because the header inspector reads from
                ' a Stream, not an array.
                Dim mstmJPEG As New MemoryStream(imgBytes.Length)
                mstmJPEG.Position = 0
                mstmJPEG.Write(imgBytes, 0, imgBytes.Length)

                Dim jpgWidth As Integer = 0
                Dim jpgHeight As Integer = 0
                Dim jpgBitsPerPixel As Integer = 0
                Dim jpgDpiX As Integer = 0
                Dim jpgDpiY As Integer = 0
                Dim jpgNumComponents As Integer = 0
                Dim jpgIsProgressive As Boolean = False
                modJPG.JPGstream_GetImageInfo(mstmJPEG, jpgWidth, jpgHeight, jpgBitsPerPixel, jpgDpiX, jpgDpiY, jpgNumComponents, jpgIsProgressive, isGrayScale, 0)
                mstmJPEG.Dispose()

                ' Grayscale JPEG is returned unchanged with the DCTDecode filter, and no Flate
                ' attempt is made.
                If isGrayScale Then
                    ReDim compressedBytes(imgBytes.Length - 1)
                    Array.Copy(imgBytes, 0, compressedBytes, 0, imgBytes.Length)
                    Return filterJPEG
                End If

                StreamFilter_Deflate_CompressBytes(imgBytes, imgBytes.Length, datFlate, lenFlate)
                ' Flate wrapping is kept only if it is strictly smaller once both dictionary
                ' fragments are counted. A tie keeps plain DCTDecode.
                If lenFlate + lenFlateHead < imgBytes.Length + lenJPEGhead Then
                    compressedBytes = datFlate
                    Return filterFlateStr
                End If
                ReDim compressedBytes(imgBytes.Length - 1)
                Array.Copy(imgBytes, 0, compressedBytes, 0, imgBytes.Length)
                Return filterJPEG
            End If

            '  gather the raw byte data out of the bitmap-data...which came from the JPG
            ArrayB_FileBytesToImageBytes(imgBytes, dataJPEG, imgWidthWid, imgHeightWid, imgPixFormatWid, imgStrideWid)
            ' Row padding is removed so that the pixel rows are packed. The predictor and Columns
            ' strings assume tightly packed data.
            ArrayB_RemoveImageRowPadding(dataJPEG, imgPixFormatWid.BitsPerPixel, imgWidthWid, imgStrideWid)

            ' PDF expects RGB order, so BGR data is swapped. BGRA data first loses its alpha
            ' channel and then is swapped.
            If imgPixFormatWid = PixelFormats.Bgr24 Then
                ArrayB_BGRtoRGB(dataJPEG)
                imgPixFormatWid = PixelFormats.Rgb24
            ElseIf imgPixFormatWid = PixelFormats.Bgra32 Then
                ArrayB_BGRAtoBGR(dataJPEG)
                ArrayB_BGRtoRGB(dataJPEG)
                imgPixFormatWid = PixelFormats.Rgb24
            End If
            ' The JPEG-only candidates are disqualified on the decode path. Subtracting the header
            ' means the later addition lands exactly on MaxValue.
            lenFlate = Integer.MaxValue - lenFlateHead
            lenJPXdecode = Integer.MaxValue - lenJPXhead
            lenJPXstr = Integer.MaxValue - lenJPXstrhead
            dataLen = dataLen + lenJPEGhead
        Else
            ' For non-JPEG input the pixel buffer is a plain copy, so the encoders never change
            ' imgBytes.
            ReDim dataJPEG(imgBytes.Length - 1)
            Array.Copy(imgBytes, 0, dataJPEG, 0, imgBytes.Length)
            lenFlate = Integer.MaxValue - lenFlateHead
            lenJPXdecode = Integer.MaxValue - lenJPXhead
            lenJPXstr = Integer.MaxValue - lenJPXstrhead
        End If

        '
        '  got LZW result -- bad
        '
        filterLZWstr = "/Filter/LZWDecode"

        ' The same run-only-if-enabled pattern is used for every remaining candidate. Each gets a
        ' placeholder array and a header length even when it is skipped.
        ReDim datLZW(0)
        lenLZWhead = Len(filterLZWstr)
        If useFilterLZW Then
            StreamFilter_LZW_CompressBytes(dataJPEG, dataJPEG.Length, datLZW, lenLZW, 12, True)
        End If

        '
        '  got LZW result -- PNG result
        '
        filterLZWPNGstr = "/Filter/LZWDecode" & _
                          "/DecodeParms<</Columns " & CStr(imgWidth) & "/Predictor 2" & "/Colors " & CStr(imgBPP \ 8) & ">>"

        ReDim datLZWpng(0)
        ReDim datLZWpngCodes(0)
        lenLZWpngHeader = Len(filterLZWPNGstr)
        If useFilterLZWhorz Then
            ArrayB_PerformDifferencing_Horz(dataJPEG, datLZWpng, imgWidth, imgBPP)
            StreamFilter_LZW_CompressBytes(datLZWpng, datLZWpng.Length, datLZWpngCodes, lenLZWpng, 12, True)
        End If

        '
        '  got FLATE result -- should be very good
        '
        flateBaseStr = "/Filter/FlateDecode"

        ReDim datFlateBase(0)
        flateBaseLng = Len(flateBaseStr)
        If useFlate Then
            ' The only encoder that runs by default. It compresses dataJPEG, which holds decoded
            ' pixels on the JPEG path and a copy of the input otherwise.
            StreamFilter_Deflate_CompressBytes(dataJPEG, dataJPEG.Length, datFlateBase, flateDatLen)
        End If

        '
        '  got FLATE w/ horizontal differencing result
        '
        filterFlateHorzStr = "/Filter/FlateDecode" & _
                             "/DecodeParms<</Columns " & CStr(imgWidth) & "/Predictor 2" & "/Colors " & CStr(imgBPP \ 8) & ">>"

        ReDim datFlateHorz(0)
        ReDim datFlateHorzCodes(0)
        lenFlateHorzHead = Len(filterFlateHorzStr)
        If useFilter_flatehorz Then
            ArrayB_PerformDifferencing_Horz(dataJPEG, datFlateHorz, imgWidth, imgBPP)
            StreamFilter_Deflate_CompressBytes(datFlateHorz, datFlateHorz.Length, datFlateHorzCodes, lenFlateHorz)
        End If

        '
        '  got FLATE w/ PNG filter result
        '
        filterFlatePNGstr = "/Filter/FlateDecode" & _
                            "/DecodeParms<</Columns " & CStr(imgWidth) & "/Predictor 15" & "/Colors " & CStr(imgBPP \ 8) & ">>"

        ReDim datFlatePNG(0)
        ReDim datFlatePNGcodes(0)
        lenFlatePNGhead = Len(filterFlatePNGstr)
        If useFilter_png Then
            ArrayB_PerformDifferencing_PNG(dataJPEG, datFlatePNG, imgWidth, imgBPP)
            StreamFilter_Deflate_CompressBytes(datFlatePNG, datFlatePNG.Length, datFlatePNGcodes, lenFlatePNG)
        End If

        '
        '  estimate best RLE-based result
        '
        filterRLEstr = "/Filter/RunLengthDecode"
        ReDim datRLE(0)
        lenRLEhead = Len(filterRLEstr)
        If useFilter_rle Then
            StreamFilter_RunLength_CompressBytes(dataJPEG, dataJPEG.Length, datRLE, lenRLE)
        End If
        filterFlateRLEstr = "/Filter[/FlateDecode/RunLengthDecode]"
        ReDim datFlate_RLE(0)
        lenFlate_RLEhead = Len(filterFlateRLEstr)
        If useFilter_flaterle Then
            ' Flate over RLE reads datRLE, so it needs the RLE pass above to have run first.
            StreamFilter_Deflate_CompressBytes(datRLE, datRLE.Length, datFlate_RLE, lenFlate_RLE)
        End If

        ' Header costs are added for every candidate. The JPEG and JPX costs preset to MaxValue
        ' minus their headers land exactly on MaxValue.
        flateDatLen = flateDatLen + flateBaseLng
        lenFlateHorz = lenFlateHorz + lenFlateHorzHead
        lenRLE = lenRLE + lenRLEhead
        lenFlate_RLE = lenFlate_RLE + lenFlate_RLEhead
        lenFlate = lenFlate + lenFlateHead
        lenFlatePNG = lenFlatePNG + lenFlatePNGhead
        lenJPXdecode = lenJPXdecode + lenJPXhead
        lenJPXstr = lenJPXstr + lenJPXstrhead
        lenLZW = lenLZW + lenLZWhead
        lenLZWpng = lenLZWpng + lenLZWpngHeader

        '
        '  consider the lengths of all the other compression methods
        '    - if all those are larger than the Flate length, then Flate is best
        '
        If Not useFlate Then
            ' As in the data selector, every disabled candidate is priced at MaxValue after the
            ' header addition.
            flateDatLen = Integer.MaxValue
        End If
        If Not useFilter_flatehorz Then
            lenFlateHorz = Integer.MaxValue
        End If
        If Not useFilter_png Then
            lenFlatePNG = Integer.MaxValue
        End If
        If Not useFilter_rle Then
            lenRLE = Integer.MaxValue
        End If
        If Not useFilter_flaterle Then
            lenFlate_RLE = Integer.MaxValue
        End If
        If Not useFilter_jpx Then
            lenJPXdecode = Integer.MaxValue
        End If
        If Not useFilter_flatejpx Then
            lenJPXstr = Integer.MaxValue
        End If
        If Not useFilterLZW Then
            lenLZW = Integer.MaxValue
        End If
        If Not useFilterLZWhorz Then
            lenLZWpng = Integer.MaxValue
        End If

        '
        '  we output only lowest-cost byte array
        '
        outFilterVal = ""

        ' The order fixes the Case numbers below. Raw data comes first and wins ties against any
        ' encoder of equal cost.
        codeLens = New Integer() {dataLen, _
                                  flateDatLen, lenFlateHorz, _
                                  lenFlatePNG, _
                                  lenRLE, lenFlate_RLE, _
                                  lenFlate, _
                                  lenJPXdecode, lenJPXstr, _
                                  lenLZW, lenLZWpng}
        ' On the JPEG decode path, Case 0 returns the original JPEG bytes, not the decoded pixels,
        ' while the Flate cases return compressed pixels. The output format therefore depends on
        ' which case wins.
        Select Case ArrayInt_GetLowestValueIndex(codeLens)
            Case 0
                '
                '  input bytes are best (or unchanged)
                '
                ReDim compressedBytes(imgBytes.Length - 1)
                Array.Copy(imgBytes, 0, compressedBytes, 0, imgBytes.Length)
                ' Raw output needs a filter only when it is JPEG. Uncompressed pixels return "".
                If imgDataIsJPEG Then
                    outFilterVal = filterJPEG
                End If
            Case 1
                '
                '  flate is best
                '
                outFilterVal = flateBaseStr
                compressedBytes = datFlateBase
            Case 2
                '
                '  flate with horizontal differencing is best
                '
                outFilterVal = filterFlateHorzStr
                compressedBytes = datFlateHorzCodes
            Case 3
                '
                '  flate with PNG differencing is best
                '
                outFilterVal = filterFlatePNGstr
                compressedBytes = datFlatePNGcodes
            Case 4
                '
                '  run-length is best
                '
                outFilterVal = filterRLEstr
                compressedBytes = datRLE
            Case 5
                '
                '  flate run-length is best
                '
                outFilterVal = filterFlateRLEstr
                compressedBytes = datFlate_RLE
            Case 6
                '
                '  flate JPEG is best
                '
                outFilterVal = filterFlateStr
                compressedBytes = datFlate
            Case 7
                '
                '  JPX is best
                '
                outFilterVal = filterJPXdecode
                compressedBytes = datJPXdecode
            Case 8
                '
                '  flate JPX is best
                '
                outFilterVal = filterJPXstr
                compressedBytes = datJPXstr
            Case 9
                '
                '  LZW is best
                '
                outFilterVal = filterLZWstr
                compressedBytes = datLZW
            Case 10
                '
                '  LZW with horizontal differencing is best
                '
                outFilterVal = filterLZWPNGstr
                compressedBytes = datLZWpngCodes
        End Select
        If compressedBytes.Length <= 1 Then
            compressedBytes = compressedBytes
        End If

        Return outFilterVal

    End Function

    ''' <summary>
    ''' Reads the object numbers from an object stream's header of N "objnum offset" pairs. For
    ''' example, "12 0 15 34 ..." with valN 2 gives {12, 15}. The function returns True on success
    ''' and throws PDFobj_Exception on a bad count.
    ''' </summary>
    Public Function PDFobjStream_GetObjIDs(ByRef containerBytes As Byte(), _
                                           ByVal valN As Integer, _
                                           ByRef retIDs As Integer()) _
                                           As Boolean
        Dim s As String = ""
        Dim sIDPairs As String
        Dim sPairs As String()
        Dim idx As Integer

        s = ArrayB_GetString(containerBytes, 0, containerBytes.Length)
        If valN < 0 Then
            Throw New PDFobj_Exception(Nothing, _
                                       "Invalid object stream count: " & CStr(valN))
        End If
        ' Only the first valN*30 characters are scanned for the header tokens. The Long arithmetic
        ' keeps a large valN from overflowing before the Min.
        sIDPairs = PDFstr_CleanWhiteSpace(Left(s, CInt(Math.Min(CLng(valN) * 30, CLng(s.Length)))))
        sPairs = Split(sIDPairs)
        ' At least two tokens per object are needed. valN 0 passes and yields an empty retIDs.
        If CLng(valN) * 2 > sPairs.Length Then
            Throw New PDFobj_Exception(Nothing, _
                                       "Invalid object stream count: " & CStr(valN))
        End If

        ReDim retIDs(valN - 1)
        For idx = 0 To valN - 1
            ' Even tokens are object numbers. Val reads the leading number and gives 0 for
            ' non-numeric text.
            retIDs(idx) = CInt(Val(sPairs(idx * 2)))
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns the text of object objIdx from a decoded object stream. Its start is its header
    ''' offset plus valFirst, and it ends where the next object starts or at the end of the
    ''' container. With addObjWrapper, the text is wrapped as "objnum 0 obj" … "endobj".
    ''' </summary>
    Public Function PDFobjStream_ReadObject(ByRef containerBytes As Byte(), _
                                            ByVal valFirst As Integer, _
                                            ByVal valN As Integer, _
                                            ByVal objIdx As Integer, _
                                            Optional ByVal addObjWrapper As Boolean = False) As String
        Dim objText As String = ""
        Dim sIDPairs As String
        Dim sPairs As String()
        Dim sObjID As String
        Dim valOffset As Integer
        Dim sObjID_Prev As String
        Dim sOffset_Next As String
        Dim valOffset_Prev As Integer
        Dim valLen As Integer

        objText = ArrayB_GetString(containerBytes, 0, containerBytes.Length)
        ' The index must lie in [0, valN) before any token is read, so the pair lookups below stay
        ' in range.
        If valN < 0 OrElse objIdx < 0 OrElse objIdx >= valN Then
            Throw New PDFobj_Exception(Nothing, _
                                       "Invalid object stream index: " & CStr(objIdx))
        End If
        sIDPairs = PDFstr_CleanWhiteSpace(Left(objText, CInt(Math.Min(CLng(valN) * 30, CLng(objText.Length)))))
        sPairs = Split(sIDPairs)
        If CLng(valN) * 2 > sPairs.Length Then
            Throw New PDFobj_Exception(Nothing, _
                                       "Invalid object stream count: " & CStr(valN))
        End If

        ' determine position based-on object idx
        sObjID = sPairs(objIdx * 2 + 1)
        ' The offset token is rebased by valFirst and must land within [0, containerBytes.Length].
        If Not PDFobjStream_GetOffsetInRange(sObjID, valFirst, containerBytes.Length, valOffset) Then
            Throw New PDFobj_Exception(Nothing, _
                                       "Invalid object stream offset: " & sObjID)
        End If

        sObjID_Prev = sPairs(objIdx * 2 + 0)

        ' determine extent of object (based-on next object idx)
        valLen = 0
        ' The last object has no following offset, so it runs to the end of the container.
        If objIdx = valN - 1 Then
            ' special case -- last object IDs doesn't have following segment
            valLen = containerBytes.Length - valOffset
        Else
            sOffset_Next = sPairs((objIdx + 1) * 2 + 1)
            If Not PDFobjStream_GetOffsetInRange(sOffset_Next, valFirst, containerBytes.Length, valOffset_Prev) Then
                Throw New PDFobj_Exception(Nothing, _
                                           "Invalid object stream offset: " & sOffset_Next)
            End If
            ' For example, valFirst 20 with pairs "5 0 6 14": object 0 starts at 20, the next at
            ' 34, so its length is 14. Offsets that go backwards are rejected below.
            valLen = valOffset_Prev - valOffset
            If valLen < 0 Then
                Throw New PDFobj_Exception(Nothing, _
                                           "Invalid object stream offset: " & sOffset_Next)
            End If
        End If

        ' store items from stream into new array
        If addObjWrapper Then
            '  "x 0 obj" & vbLf & objbody & vbLf & "endobj" & vbLf
            Return sObjID_Prev & " 0 obj" & vbLf & _
                    Mid(objText, valOffset + 1, valLen) & vbLf & _
                    "endobj" & vbLf
        Else
            ' Mid is 1-based, so +1 converts the 0-based offset. A trailing line feed is appended
            ' in both modes.
            Return Mid(objText, valOffset + 1, valLen) & vbLf
        End If
    End Function

    ''' <summary>
    ''' Parses an offset token with Val, rejects values outside Int32, and adds valFirst in Long to
    ''' avoid overflow. The result must be within [0, dataLen]. An offset equal to dataLen is
    ''' allowed and gives an empty object at the end. CInt rounds fractional tokens to the nearest
    ''' integer.
    ''' </summary>
    Private Function PDFobjStream_GetOffsetInRange(ByVal offsetStr As String, _
                                                   ByVal valFirst As Integer, _
                                                   ByVal dataLen As Integer, _
                                                   ByRef retOffset As Integer) As Boolean
        Dim d As Double = Val(offsetStr)
        If Double.IsNaN(d) OrElse d < -2147483648.0 OrElse d > 2147483647.0 Then
            Return False
        End If
        Dim total As Long = CLng(CInt(d)) + CLng(valFirst)
        If total < 0 OrElse total > dataLen Then
            Return False
        End If
        retOffset = CInt(total)
        Return True
    End Function

    ''' <summary>
    ''' Recognises "id gen R" references. A string ending in " 0 R" takes a fast path. Another " R"
    ''' form must be exactly three space-separated tokens or PDF_Exception-style parsing fails with
    ''' PDFobj_Exception. A string with no " R" suffix returns False with the outputs untouched.
    ''' </summary>
    Public Function PDFstr_ParseObjectRef(ByVal inpValStr As String, _
                                          Optional ByRef retObjID As Integer = 0, _
                                          Optional ByRef retObjGen As UInt16 = 0) As Boolean
        ' return TRUE if object reference found
        Dim arrStr As String()
        Dim bSuccess As Boolean

        ' use quick test
        If inpValStr.EndsWith(" 0 R") Then
            ' The last four characters " 0 R" are dropped and Val reads the object number from
            ' what remains.
            retObjID = CInt(Val(Left(inpValStr, inpValStr.Length - 4)))
            retObjGen = 0
            If retObjID < 1 Then
                retObjID = retObjID
            End If
            Return True
        End If

        If inpValStr.EndsWith(" R") Then
            ' Split on single spaces, so repeated spaces create empty tokens. For example, "7  2
            ' R" has four tokens and throws.
            arrStr = Split(inpValStr)
            bSuccess = False
            If arrStr.Length = 3 Then
                If IsNumeric(arrStr(0)) Then
                    If IsNumeric(arrStr(1)) Then
                        If arrStr(2) = "R" Then
                            retObjID = CInt(Val(arrStr(0)))
                            ' CUShort raises OverflowException for a generation outside 0 to
                            ' 65535.
                            retObjGen = CUShort(Val(arrStr(1)))
                            If retObjID < 1 Then
                                retObjID = retObjID
                            End If
                            bSuccess = True
                        End If
                    End If
                End If
            End If
            If Not bSuccess Then
                Throw New PDFobj_Exception(Nothing, _
                                           "Unable to parse object reference: " & inpValStr)
            End If
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Joins the non-blank entries from startIdx with single spaces inside "[...]". For example,
    ''' {"a", "", "/b"} gives "[a /b]". A single value comes back bare, without brackets, unless
    ''' alwaysReturnAnArray is set. No values gives "[]".
    ''' </summary>
    Public Function PDFstr_ValArray_FromStrings(ByRef inpStrArray As String(), _
                                                ByVal startIdx As Integer, _
                                                Optional ByVal alwaysReturnAnArray As Boolean = False) _
                                                 As String
        Dim retStr As StringBuilder
        Dim valCount As Integer
        Dim idx As Integer

        '  assemble potential array-value if multiple output strings were generated
        retStr = New StringBuilder("[")
        valCount = 0
        For idx = startIdx To inpStrArray.Length - 1
            If Trim(inpStrArray(idx)) <> "" Then
                retStr.Append(inpStrArray(idx) & " ")
                valCount = valCount + 1
            End If
        Next
        ' Removes the trailing separator space, but only when at least one value was appended
        ' after "[".
        If retStr.Length > 1 Then
            retStr.Length = retStr.Length - 1
        End If
        retStr.Append("]")
        If valCount = 1 Then
            If Not alwaysReturnAnArray Then
                ' Mid from 2 for Length - 2 characters removes the enclosing brackets, leaving the
                ' single value.
                Return Mid(retStr.ToString(), 2, retStr.Length - 2)
            End If
        End If
        Return retStr.ToString
    End Function

    ''' <summary>
    ''' Wraps each entry from startIdx in "&lt;&lt;...&gt;&gt;" unless it already starts and ends
    ''' that way, and joins the results inside "[...]". Unlike the value version, blank entries are
    ''' kept and become "&lt;&lt;&gt;&gt;". A Nothing entry throws at StartsWith.
    ''' </summary>
    Public Function PDFstr_DictArray_FromStrings(ByRef inpStrArray As String(), _
                                                 ByVal startIdx As Integer, _
                                                 Optional ByVal alwaysReturnAnArray As Boolean = False) _
                                                 As String
        Dim retStr As StringBuilder
        Dim valCount As Integer
        Dim idx As Integer

        '  assemble potential array-value if multiple output strings were generated
        retStr = New StringBuilder("[")
        valCount = 0
        For idx = startIdx To inpStrArray.Length - 1
            If inpStrArray(idx).StartsWith("<<") AndAlso _
               inpStrArray(idx).EndsWith(">>") Then
                retStr.Append(inpStrArray(idx) & " ")
            Else
                retStr.Append("<<" & inpStrArray(idx) & ">> ")
            End If
            valCount = valCount + 1
        Next
        If retStr.Length > 1 Then
            retStr.Length = retStr.Length - 1
        End If
        retStr.Append("]")
        If valCount = 1 Then
            If Not alwaysReturnAnArray Then
                ' A single dictionary is returned without brackets and trimmed. For example,
                ' {"/Type /X"} gives "<</Type /X>>".
                Return Trim(Mid(retStr.ToString(), 2, retStr.Length - 2))
            End If
        End If
        Return retStr.ToString
    End Function

    ''' <summary>
    ''' Returns True when the name, after an optional leading "/", has "+" as its seventh character.
    ''' For example, "/ABCDEF+Arial" returns True. The six characters before the "+" are not
    ''' checked.
    ''' </summary>
    Public Function PDFstr_IsFontNameAsubset(ByVal inpFontName As String) As Boolean
        '
        '  given font name with or without /F prefix,
        '    if results look like a name which can be a subset, then return TRUE
        '

        '  if has /F prefix, strip it off
        If Left(inpFontName, 1) = "/" Then
            inpFontName = Mid(inpFontName, 2)
            '  if has "XXXXXX+" prefix, then (probably) valid (random) subset
            If Mid(inpFontName, 7, 1) = "+" Then
                Return True
            End If
        Else
            '  if has "XXXXXX+" prefix, then (probably) valid (random) subset
            If Mid(inpFontName, 7, 1) = "+" Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Skips leading whitespace using the PDFread_SpaceChars table and reports whether the first
    ''' other character is "[". The loop stops before the last character, so a lone "[" returns
    ''' False.
    ''' </summary>
    Public Function PDFstr_IsArray(ByVal inpHeaderStr As String) As Boolean
        Dim i As Integer

        For i = 0 To inpHeaderStr.Length - 2

            If Not PDFread_SpaceChars(Asc(inpHeaderStr(i))) Then
                If inpHeaderStr(i) = "[" Then
                    Return True
                End If
                Return False
            End If

        Next

        Return False
    End Function

    ''' <summary>
    ''' A "(" opens a literal string and a single "&lt;" opens a hex string, while "&lt;&lt;" is a
    ''' dictionary. Stopping the loop one character early keeps the i + 1 lookahead in bounds.
    ''' </summary>
    Public Function PDFstr_IsString(ByVal inpHeaderStr As String) As Boolean
        Dim i As Integer

        For i = 0 To inpHeaderStr.Length - 2

            If Not PDFread_SpaceChars(Asc(inpHeaderStr(i))) Then
                If inpHeaderStr(i) = "(" Then
                    Return True
                End If
                If inpHeaderStr(i) = "<" AndAlso _
                   inpHeaderStr(i + 1) <> "<" Then
                    Return True
                End If
                Return False
            End If

        Next

        Return False
    End Function

    ''' <summary>
    ''' A purely textual test: any text ending in " R" counts, with no check of the numbers before
    ''' it.
    ''' </summary>
    Public Function PDFstr_IsReference(ByVal inpStr As String) As Boolean
        If Right(inpStr, 2) = " R" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True only when the first non-whitespace characters are "&lt;&lt;". Any other first
    ''' character, including a lone "&lt;", returns False.
    ''' </summary>
    Public Function PDFstr_IsDictionary(ByVal inpHeaderStr As String) As Boolean
        Dim i As Integer

        For i = 0 To inpHeaderStr.Length - 2

            If Not PDFread_SpaceChars(Asc(inpHeaderStr(i))) Then
                If inpHeaderStr(i) = "<" Then
                    If inpHeaderStr(i + 1) = "<" Then
                        Return True
                    End If
                    Return False
                End If
                Return False
            End If

        Next

        Return False
    End Function


    ''' <summary>
    ''' Lookup table indexed by character code, True for characters the Is* tests treat as
    ''' whitespace. It must be populated before those tests run, since indexing Nothing throws.
    ''' </summary>
    Public PDFread_SpaceChars As Boolean()

End Module
