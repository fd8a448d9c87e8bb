Imports System.IO

''' <summary>
''' TIFF files (TIFF 6.0) and the CCITT run-length codes of ITU-T T.4 (Group 3) and T.6 (Group 4).
''' Coded bits travel as strings of "0" and "1" characters, first bit first: clsConvert_DC2TIF
''' builds its rows with CCITT_GetHuffmanRunLengthCode, and modDC's Group 3, Group 4 and MMR
''' decoders read them back with CCITT_GetHuffmanRunLength and CCITT_GetGroup4RunLength.
''' </summary>
Module modTIF

    'T.4 terminating codes, runs 0 to 63
    Private ReadOnly CCITT_WhiteTermCodes() As String = { _
        "00110101", "000111", "0111", "1000", "1011", "1100", "1110", "1111", _
        "10011", "10100", "00111", "01000", "001000", "000011", "110100", "110101", _
        "101010", "101011", "0100111", "0001100", "0001000", "0010111", "0000011", "0000100", _
        "0101000", "0101011", "0010011", "0100100", "0011000", "00000010", "00000011", "00011010", _
        "00011011", "00010010", "00010011", "00010100", "00010101", "00010110", "00010111", "00101000", _
        "00101001", "00101010", "00101011", "00101100", "00101101", "00000100", "00000101", "00001010", _
        "00001011", "01010010", "01010011", "01010100", "01010101", "00100100", "00100101", "01011000", _
        "01011001", "01011010", "01011011", "01001010", "01001011", "00110010", "00110011", "00110100"}
    Private ReadOnly CCITT_BlackTermCodes() As String = { _
        "0000110111", "010", "11", "10", "011", "0011", "0010", "00011", _
        "000101", "000100", "0000100", "0000101", "0000111", "00000100", "00000111", "000011000", _
        "0000010111", "0000011000", "0000001000", "00001100111", "00001101000", "00001101100", "00000110111", "00000101000", _
        "00000010111", "00000011000", "000011001010", "000011001011", "000011001100", "000011001101", "000001101000", "000001101001", _
        "000001101010", "000001101011", "000011010010", "000011010011", "000011010100", "000011010101", "000011010110", "000011010111", _
        "000001101100", "000001101101", "000011011010", "000011011011", "000001010100", "000001010101", "000001010110", "000001010111", _
        "000001100100", "000001100101", "000001010010", "000001010011", "000000100100", "000000110111", "000000111000", "000000100111", _
        "000000101000", "000001011000", "000001011001", "000000101011", "000000101100", "000001011010", "000001100110", "000001100111"}
    'T.4 make-up codes, runs 64 to 1728 in steps of 64
    Private ReadOnly CCITT_WhiteMakeUpCodes() As String = { _
        "11011", "10010", "010111", "0110111", "00110110", "00110111", "01100100", "01100101", _
        "01101000", "01100111", "011001100", "011001101", "011010010", "011010011", "011010100", "011010101", _
        "011010110", "011010111", "011011000", "011011001", "011011010", "011011011", "010011000", "010011001", _
        "010011010", "011000", "010011011"}
    Private ReadOnly CCITT_BlackMakeUpCodes() As String = { _
        "0000001111", "000011001000", "000011001001", "000001011011", "000000110011", "000000110100", "000000110101", "0000001101100", _
        "0000001101101", "0000001001010", "0000001001011", "0000001001100", "0000001001101", "0000001110010", "0000001110011", "0000001110100", _
        "0000001110101", "0000001110110", "0000001110111", "0000001010010", "0000001010011", "0000001010100", "0000001010101", "0000001011010", _
        "0000001011011", "0000001100100", "0000001100101"}
    'make-up codes of both colours, runs 1792 to 2560 in steps of 64
    Private ReadOnly CCITT_ExtMakeUpCodes() As String = { _
        "00000001000", "00000001100", "00000001101", "000000010010", "000000010011", "000000010100", "000000010101", _
        "000000010110", "000000010111", "000000011100", "000000011101", "000000011110", "000000011111"}
    Private Const CCITT_EOL As String = "000000000001"

    'code string -> run length, built on first use
    Private CCITT_WhiteCodes As Dictionary(Of String, Integer)
    Private CCITT_BlackCodes As Dictionary(Of String, Integer)

#Region "CCITT T.4 / T.6"

    ''' <summary>
    ''' Returns the T.4 code string of one run: make-up code(s) and the terminating code, e.g. 70
    ''' white gives "11011" &amp; "1110". runLength -1 gives an EOL, led by as many fill zeros as
    ''' make codeSoFar (the row's code before it) end on a byte boundary with it.
    ''' </summary>
    Public Function CCITT_GetHuffmanRunLengthCode(ByVal runLength As Integer, ByVal isBlack As Boolean, ByVal codeSoFar As String) As String
        Dim retCode As String = ""

        If runLength < 0 Then
            Return New String("0"c, (8 - (Len(codeSoFar) + Len(CCITT_EOL)) Mod 8) Mod 8) & CCITT_EOL
        End If

        'runs of 2624 and more begin with make-up codes of 2560
        Do While runLength >= 2624
            retCode = retCode & CCITT_ExtMakeUpCodes(12)
            runLength = runLength - 2560
        Loop
        If runLength >= 1792 Then
            retCode = retCode & CCITT_ExtMakeUpCodes(runLength \ 64 - 28)
        ElseIf runLength >= 64 Then
            If isBlack Then
                retCode = retCode & CCITT_BlackMakeUpCodes(runLength \ 64 - 1)
            Else
                retCode = retCode & CCITT_WhiteMakeUpCodes(runLength \ 64 - 1)
            End If
        End If

        If isBlack Then
            Return retCode & CCITT_BlackTermCodes(runLength Mod 64)
        Else
            Return retCode & CCITT_WhiteTermCodes(runLength Mod 64)
        End If
    End Function

    ''' <summary>
    ''' Reads one run of the given colour at bitPos (1-based) of bitStr: make-up codes and their
    ''' terminating code together give retRunLength, their bit count retCodeLen. An EOL (with any
    ''' fill zeros before it) gives retRunLength -1. Where no whole code stands (too few bits or bad
    ''' ones) it returns False with retRunLength 0 and retCodeLen 1.
    ''' </summary>
    Public Function CCITT_GetHuffmanRunLength(ByRef bitStr As String, ByVal bitPos As Integer, ByVal isBlack As Boolean, ByRef retRunLength As Integer, ByRef retCodeLen As Integer) As Boolean
        Dim codeLen As Integer
        Dim runValue As Integer
        Dim runTotal As Integer = 0
        Dim totalLen As Integer = 0

        codeLen = CCITT_GetEOLLength(bitStr, bitPos)
        If codeLen > 0 Then
            retRunLength = -1
            retCodeLen = codeLen
            Return True
        End If

        'make-up codes (64 and more) are followed by more codes of the run
        Do
            runValue = CCITT_GetCodeValue(bitStr, bitPos + totalLen, isBlack, codeLen)
            If runValue < 0 Then
                retRunLength = 0
                retCodeLen = 1
                Return False
            End If
            runTotal = runTotal + runValue
            totalLen = totalLen + codeLen
        Loop While runValue >= 64

        retRunLength = runTotal
        retCodeLen = totalLen
        Return True
    End Function

    ''' <summary>
    ''' Reads the T.6 (two-dimensional) code at bitPos and returns the run of the current colour
    ''' that starts at a0 (the row's current x): vertical modes end it at b1 + 0..3 / - 1..3, a pass
    ''' code moves a0 to b2 and the next code adds on. refLine holds the reference row's change
    ''' positions (cumulative run ends, first a white run; its last one is the row width), refCount
    ''' of them. A horizontal mode returns its first run and sets horzModeHit; while horzModeHit is
    ''' set the next call reads the second run as a one-dimensional code (the caller clears it).
    ''' EOL gives retRunLength -1; False where no whole code stands (retRunLength 0).
    ''' </summary>
    Public Function CCITT_GetGroup4RunLength(ByRef bitStr As String, ByVal bitPos As Integer, ByVal isBlack As Boolean, ByVal a0 As Integer, ByRef refLine() As Integer, ByVal refCount As Integer, ByRef retRunLength As Integer, ByRef retCodeLen As Integer, ByRef horzModeHit As Boolean) As Boolean
        Dim codePos As Integer = bitPos
        Dim runStart As Integer = a0
        Dim a0Search As Integer
        Dim lineEnd As Integer
        Dim b1 As Integer, b2 As Integer
        Dim refIdx As Integer
        Dim codeLen As Integer
        Dim runValue As Integer
        Dim vertDelta As Integer

        If horzModeHit Then
            Return CCITT_GetHuffmanRunLength(bitStr, bitPos, isBlack, retRunLength, retCodeLen)
        End If

        lineEnd = refLine(refCount - 1)
        'at the row's start a0 stands left of the first pixel, so a change at 0 counts for b1
        a0Search = a0
        If a0 = 0 And Not isBlack Then a0Search = -1

        Do
            codeLen = CCITT_GetEOLLength(bitStr, codePos)
            If codeLen > 0 Then
                retRunLength = -1
                retCodeLen = codePos - bitPos + codeLen
                Return True
            End If

            'b1: first change right of a0 to the other colour (even entries turn black), b2 the next
            b1 = lineEnd
            b2 = lineEnd
            For refIdx = IIf(isBlack, 1, 0) To refCount - 1 Step 2
                If refLine(refIdx) > a0Search Then
                    b1 = refLine(refIdx)
                    If refIdx + 1 < refCount Then b2 = refLine(refIdx + 1)
                    Exit For
                End If
            Next

            vertDelta = 99
            If Mid$(bitStr, codePos, 1) = "1" Then
                vertDelta = 0 : codeLen = 1
            ElseIf Mid$(bitStr, codePos, 3) = "011" Then
                vertDelta = 1 : codeLen = 3
            ElseIf Mid$(bitStr, codePos, 3) = "010" Then
                vertDelta = -1 : codeLen = 3
            ElseIf Mid$(bitStr, codePos, 6) = "000011" Then
                vertDelta = 2 : codeLen = 6
            ElseIf Mid$(bitStr, codePos, 6) = "000010" Then
                vertDelta = -2 : codeLen = 6
            ElseIf Mid$(bitStr, codePos, 7) = "0000011" Then
                vertDelta = 3 : codeLen = 7
            ElseIf Mid$(bitStr, codePos, 7) = "0000010" Then
                vertDelta = -3 : codeLen = 7
            ElseIf Mid$(bitStr, codePos, 4) = "0001" Then
                'pass mode: the colour runs on below b2
                a0 = b2
                a0Search = b2
                codePos = codePos + 4
                Continue Do
            ElseIf Mid$(bitStr, codePos, 3) = "001" Then
                'horizontal mode: first run now, the second on the next call
                If Not CCITT_GetHuffmanRunLength(bitStr, codePos + 3, isBlack, runValue, codeLen) Then Exit Do
                If runValue < 0 Then Exit Do
                retRunLength = a0 - runStart + runValue
                retCodeLen = codePos - bitPos + 3 + codeLen
                horzModeHit = True
                Return True
            End If
            If vertDelta = 99 Then Exit Do

            retRunLength = b1 + vertDelta - runStart
            retCodeLen = codePos - bitPos + codeLen
            Return True
        Loop

        retRunLength = 0
        retCodeLen = 1
        Return False
    End Function

    'bit count of an EOL (11 or more zeros and a one) at bitPos, or 0
    Private Function CCITT_GetEOLLength(ByRef bitStr As String, ByVal bitPos As Integer) As Integer
        Dim zeroCount As Integer = 11

        If Not Mid$(bitStr, bitPos, 11) = "00000000000" Then Return 0
        Do While Mid$(bitStr, bitPos + zeroCount, 1) = "0"
            zeroCount = zeroCount + 1
        Loop
        If Mid$(bitStr, bitPos + zeroCount, 1) = "1" Then Return zeroCount + 1
        Return 0
    End Function

    'run length of the terminating or make-up code at bitPos, or -1
    Private Function CCITT_GetCodeValue(ByRef bitStr As String, ByVal bitPos As Integer, ByVal isBlack As Boolean, ByRef retCodeLen As Integer) As Integer
        Dim codeTable As Dictionary(Of String, Integer)
        Dim codeLen As Integer
        Dim runValue As Integer

        If CCITT_WhiteCodes Is Nothing Then
            CCITT_WhiteCodes = CCITT_BuildCodeTable(CCITT_WhiteTermCodes, CCITT_WhiteMakeUpCodes)
            CCITT_BlackCodes = CCITT_BuildCodeTable(CCITT_BlackTermCodes, CCITT_BlackMakeUpCodes)
        End If
        If isBlack Then codeTable = CCITT_BlackCodes Else codeTable = CCITT_WhiteCodes

        For codeLen = 2 To 13
            If bitPos + codeLen - 1 > Len(bitStr) Then Exit For
            If codeTable.TryGetValue(Mid$(bitStr, bitPos, codeLen), runValue) Then
                retCodeLen = codeLen
                Return runValue
            End If
        Next
        Return -1
    End Function

    Private Function CCITT_BuildCodeTable(ByVal termCodes() As String, ByVal makeUpCodes() As String) As Dictionary(Of String, Integer)
        Dim codeTable As New Dictionary(Of String, Integer)
        Dim i As Integer

        For i = 0 To 63
            codeTable.Add(termCodes(i), i)
        Next
        For i = 0 To UBound(makeUpCodes)
            codeTable.Add(makeUpCodes(i), (i + 1) * 64)
        Next
        For i = 0 To UBound(CCITT_ExtMakeUpCodes)
            codeTable.Add(CCITT_ExtMakeUpCodes(i), 1792 + i * 64)
        Next
        Return codeTable
    End Function

#End Region

#Region "TIFF write"

    ''' <summary>
    ''' Creates tifFileName holding the header of a one-strip CCITT Group 3 TIFF (white is zero,
    ''' fill bits before each EOL; g3Dimensions 2 marks two-dimensional coding) and the strip's
    ''' first 2 bytes: the EOL that begins a T.4 page (00 01). The caller appends the coded rows,
    ''' each closed by an EOL, and then writes the strip's byte count (those 2 bytes and its rows)
    ''' as 4 bytes, most significant first, at retByteCountAddress (a 1-based file offset, as
    ''' FileNum offsets count).
    ''' </summary>
    Public Function TIFwrite_AddHeader_Group3(ByVal tifFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal g3Dimensions As Integer, ByRef retByteCountAddress As Long) As Boolean
        Dim byteCountPos As Integer
        Dim t4Options As Integer = 4

        If g3Dimensions = 2 Then t4Options = t4Options Or 1
        File.WriteAllBytes(tifFileName, TIF_BuildHeaderBytes(imgWidth, imgHeight, imgDPIx, imgDPIy, 1, 3, 0, 0, t4Options, "", byteCountPos).Concat(New Byte() {0, 1}).ToArray)
        retByteCountAddress = byteCountPos + 1
        Return True
    End Function

    ''' <summary>
    ''' Returns, one character per byte (Chr), the header of a one-strip LZW TIFF whose
    ''' imgDataSize data bytes follow it directly. 1 bit is white-is-zero, 8 grey, 24 RGB and 32
    ''' CMYK; DPI 0 leaves the resolution out; a non-empty imgDescription becomes the
    ''' ImageDescription.
    ''' </summary>
    Public Function TIF_BuildFileHeaderStr_LZW(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBitDepth As Integer, ByVal imgDataSize As Integer, ByVal imgDescription As String) As String
        Dim headerBytes() As Byte
        Dim photometric As Integer
        Dim byteCountPos As Integer
        Dim i As Integer
        Dim retStr As New System.Text.StringBuilder

        Select Case imgBitDepth
            Case 1 : photometric = 0
            Case 24 : photometric = 2
            Case 32 : photometric = 5
            Case Else : photometric = 1
        End Select
        headerBytes = TIF_BuildHeaderBytes(imgWidth, imgHeight, imgDPIx, imgDPIy, imgBitDepth, 5, photometric, imgDataSize, -1, imgDescription, byteCountPos)
        For i = 0 To UBound(headerBytes)
            retStr.Append(Chr(headerBytes(i)))
        Next
        Return retStr.ToString
    End Function

    'Big-endian ("MM") header of a one-strip TIFF whose data follows right after it; tifT4Options
    '-1 leaves T4Options out. retByteCountPos is the 0-based position of the StripByteCounts value.
    Private Function TIF_BuildHeaderBytes(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBitDepth As Integer, ByVal tifCompression As Integer, ByVal tifPhotometric As Integer, ByVal imgDataSize As Integer, ByVal tifT4Options As Integer, ByVal imgDescription As String, ByRef retByteCountPos As Integer) As Byte()
        Dim tagIDs As New List(Of Integer)
        Dim tagTypes As New List(Of Integer)
        Dim tagCounts As New List(Of Integer)
        Dim tagValues As New List(Of Byte())
        Dim samplesPerPixel As Integer = 1
        Dim bitsPerSample As Integer = imgBitDepth
        Dim extraData As New List(Of Byte)
        Dim header As New List(Of Byte)
        Dim extraPos As Integer
        Dim dataPos As Integer
        Dim i As Integer
        Dim j As Integer
        Dim valueBytes() As Byte

        If imgBitDepth = 24 Then samplesPerPixel = 3 : bitsPerSample = 8
        If imgBitDepth = 32 Then samplesPerPixel = 4 : bitsPerSample = 8

        'tags in ascending order; values as big-endian bytes
        TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 256, 4, TIF_LongBytes(imgWidth))
        TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 257, 4, TIF_LongBytes(imgHeight))
        valueBytes = New Byte(samplesPerPixel * 2 - 1) {}
        For i = 0 To samplesPerPixel - 1
            valueBytes(i * 2 + 1) = CByte(bitsPerSample)
        Next
        TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 258, 3, valueBytes)
        TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 259, 3, TIF_ShortBytes(tifCompression))
        TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 262, 3, TIF_ShortBytes(tifPhotometric))
        If Len(imgDescription) > 0 Then
            valueBytes = System.Text.Encoding.ASCII.GetBytes(imgDescription & Chr(0))
            TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 270, 2, valueBytes)
        End If
        TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 273, 4, TIF_LongBytes(0))
        TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 277, 3, TIF_ShortBytes(samplesPerPixel))
        TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 278, 4, TIF_LongBytes(imgHeight))
        TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 279, 4, TIF_LongBytes(imgDataSize))
        If imgDPIx > 0 And imgDPIy > 0 Then
            TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 282, 5, TIF_LongBytes(imgDPIx).Concat(TIF_LongBytes(1)).ToArray)
            TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 283, 5, TIF_LongBytes(imgDPIy).Concat(TIF_LongBytes(1)).ToArray)
        End If
        If tifT4Options >= 0 Then TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 292, 4, TIF_LongBytes(tifT4Options))
        If imgDPIx > 0 And imgDPIy > 0 Then TIF_AddTag(tagIDs, tagTypes, tagCounts, tagValues, 296, 3, TIF_ShortBytes(2))

        'file header, IFD, then the values longer than 4 bytes, then the strip
        extraPos = 8 + 2 + tagIDs.Count * 12 + 4
        For i = 0 To tagIDs.Count - 1
            If tagValues(i).Length > 4 Then extraPos = extraPos + tagValues(i).Length + (tagValues(i).Length Mod 2)
        Next
        dataPos = extraPos
        extraPos = 8 + 2 + tagIDs.Count * 12 + 4

        header.AddRange(New Byte() {&H4D, &H4D, 0, 42})
        header.AddRange(TIF_LongBytes(8))
        header.AddRange(TIF_ShortBytes(tagIDs.Count))
        For i = 0 To tagIDs.Count - 1
            If tagIDs(i) = 273 Then tagValues(i) = TIF_LongBytes(dataPos)
            If tagIDs(i) = 279 Then retByteCountPos = header.Count + 8
            header.AddRange(TIF_ShortBytes(tagIDs(i)))
            header.AddRange(TIF_ShortBytes(tagTypes(i)))
            header.AddRange(TIF_LongBytes(tagCounts(i)))
            If tagValues(i).Length > 4 Then
                header.AddRange(TIF_LongBytes(extraPos + extraData.Count))
                extraData.AddRange(tagValues(i))
                If tagValues(i).Length Mod 2 = 1 Then extraData.Add(0)
            Else
                valueBytes = New Byte(3) {}
                For j = 0 To tagValues(i).Length - 1
                    valueBytes(j) = tagValues(i)(j)
                Next
                header.AddRange(valueBytes)
            End If
        Next
        header.AddRange(TIF_LongBytes(0))
        header.AddRange(extraData)
        Return header.ToArray
    End Function

    Private Sub TIF_AddTag(ByVal tagIDs As List(Of Integer), ByVal tagTypes As List(Of Integer), ByVal tagCounts As List(Of Integer), ByVal tagValues As List(Of Byte()), ByVal tagID As Integer, ByVal tagType As Integer, ByVal valueBytes() As Byte)
        tagIDs.Add(tagID)
        tagTypes.Add(tagType)
        Select Case tagType
            Case 3 : tagCounts.Add(valueBytes.Length \ 2)
            Case 4 : tagCounts.Add(valueBytes.Length \ 4)
            Case 5 : tagCounts.Add(valueBytes.Length \ 8)
            Case Else : tagCounts.Add(valueBytes.Length)
        End Select
        tagValues.Add(valueBytes)
    End Sub

    'big-endian LONG and SHORT
    Private Function TIF_LongBytes(ByVal longValue As Integer) As Byte()
        Return New Byte() {CByte((longValue >> 24) And 255), CByte((longValue >> 16) And 255), CByte((longValue >> 8) And 255), CByte(longValue And 255)}
    End Function

    Private Function TIF_ShortBytes(ByVal shortValue As Integer) As Byte()
        Return New Byte() {CByte((shortValue >> 8) And 255), CByte(shortValue And 255)}
    End Function

#End Region

#Region "TIFF read"

    ''' <summary>
    ''' Returns the stream positions of the TIFF's image file directories (one per image) in
    ''' retOffsets, at most maxImages of them (0 = all) after skipping the first firstImage, and
    ''' their number in retImageCount. The TIFF starts at position 0; offsets past streamLength end
    ''' the chain.
    ''' </summary>
    Public Function TIFstream_GetImageOffsetArray(ByVal tifStream As Stream, ByRef retOffsets() As Long, ByVal streamLength As Long, ByRef retImageCount As Integer, ByVal firstImage As Integer, ByVal maxImages As Integer) As Boolean
        Dim oldPos As Long = tifStream.Position
        Dim isMotorola As Boolean
        Dim ifdOffset As Long
        Dim imageNo As Integer = 0

        retImageCount = 0
        ReDim retOffsets(0)
        isMotorola = (TIF_ReadValue(tifStream, 0, 2, False) = &H4D4D)
        If Not (isMotorola Or TIF_ReadValue(tifStream, 0, 2, False) = &H4949) Or Not TIF_ReadValue(tifStream, 2, 2, isMotorola) = 42 Then
            tifStream.Position = oldPos
            Return False
        End If

        ifdOffset = TIF_ReadValue(tifStream, 4, 4, isMotorola)
        Do While ifdOffset > 0 And ifdOffset + 2 <= streamLength
            If imageNo >= firstImage Then
                ReDim Preserve retOffsets(retImageCount)
                retOffsets(retImageCount) = ifdOffset
                retImageCount = retImageCount + 1
                If retImageCount = maxImages Then Exit Do
            End If
            imageNo = imageNo + 1
            ifdOffset = TIF_ReadValue(tifStream, ifdOffset + 2 + TIF_ReadValue(tifStream, ifdOffset, 2, isMotorola) * 12, 4, isMotorola)
        Loop

        tifStream.Position = oldPos
        Return retImageCount > 0
    End Function

    ''' <summary>
    ''' Reads the image at ifdOffset: size, resolution in DPI (96 where the file names none), bits
    ''' per pixel (all samples) and, in retStructure, its compression: "Uncompressed", "CCITT RLE",
    ''' "Group3 1D", "Group3 2D", "Group4", "LZW", "JPEG", "Deflate", "PackBits" or "Compression n".
    ''' </summary>
    Public Function TIFstream_GetImageInfo(ByVal tifStream As Stream, ByVal ifdOffset As Long, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer, ByRef retBitsPerPixel As Integer, ByRef retStructure As String) As Boolean
        Dim oldPos As Long = tifStream.Position
        Dim tagValues() As Long
        Dim resUnit As Long = 2
        Dim compression As Long = 1
        Dim i As Integer

        tagValues = TIF_GetTagValues(tifStream, ifdOffset, 256)
        If tagValues Is Nothing Then
            tifStream.Position = oldPos
            Return False
        End If
        retWidth = CInt(tagValues(0))
        tagValues = TIF_GetTagValues(tifStream, ifdOffset, 257)
        If Not tagValues Is Nothing Then retHeight = CInt(tagValues(0))

        'BitsPerSample holds one value per sample
        retBitsPerPixel = 0
        tagValues = TIF_GetTagValues(tifStream, ifdOffset, 258)
        If tagValues Is Nothing Then tagValues = New Long() {1}
        For i = 0 To UBound(tagValues)
            retBitsPerPixel = retBitsPerPixel + CInt(tagValues(i))
        Next
        If UBound(tagValues) = 0 Then
            tagValues = TIF_GetTagValues(tifStream, ifdOffset, 277)
            If Not tagValues Is Nothing Then retBitsPerPixel = retBitsPerPixel * CInt(tagValues(0))
        End If

        tagValues = TIF_GetTagValues(tifStream, ifdOffset, 296)
        If Not tagValues Is Nothing Then resUnit = tagValues(0)
        retDPIx = TIF_GetDPI(TIF_GetTagValues(tifStream, ifdOffset, 282), resUnit)
        retDPIy = TIF_GetDPI(TIF_GetTagValues(tifStream, ifdOffset, 283), resUnit)

        tagValues = TIF_GetTagValues(tifStream, ifdOffset, 259)
        If Not tagValues Is Nothing Then compression = tagValues(0)
        Select Case compression
            Case 1 : retStructure = "Uncompressed"
            Case 2 : retStructure = "CCITT RLE"
            Case 3
                retStructure = "Group3 1D"
                tagValues = TIF_GetTagValues(tifStream, ifdOffset, 292)
                If Not tagValues Is Nothing AndAlso (tagValues(0) And 1) = 1 Then retStructure = "Group3 2D"
            Case 4 : retStructure = "Group4"
            Case 5 : retStructure = "LZW"
            Case 6, 7 : retStructure = "JPEG"
            Case 8, 32946 : retStructure = "Deflate"
            Case 32773 : retStructure = "PackBits"
            Case Else : retStructure = "Compression " & compression
        End Select

        tifStream.Position = oldPos
        Return True
    End Function

    ''' <summary>
    ''' Returns the stream positions and byte counts of the image's strips (or tiles), their number
    ''' and the sum of their byte counts.
    ''' </summary>
    Public Function TIFstream_GetImageDataPositions(ByVal tifStream As Stream, ByVal ifdOffset As Long, ByRef retOffsets() As Long, ByRef retLengths() As Integer, ByRef retCount As Integer, ByRef retTotalLength As Integer) As Boolean
        Dim oldPos As Long = tifStream.Position
        Dim dataOffsets() As Long
        Dim dataLengths() As Long
        Dim i As Integer

        dataOffsets = TIF_GetTagValues(tifStream, ifdOffset, 273)
        dataLengths = TIF_GetTagValues(tifStream, ifdOffset, 279)
        If dataOffsets Is Nothing Then
            dataOffsets = TIF_GetTagValues(tifStream, ifdOffset, 324)
            dataLengths = TIF_GetTagValues(tifStream, ifdOffset, 325)
        End If
        tifStream.Position = oldPos
        retCount = 0
        retTotalLength = 0
        If dataOffsets Is Nothing Or dataLengths Is Nothing Then Return False

        retCount = Math.Min(dataOffsets.Length, dataLengths.Length)
        ReDim retOffsets(retCount - 1)
        ReDim retLengths(retCount - 1)
        For i = 0 To retCount - 1
            retOffsets(i) = dataOffsets(i)
            retLengths(i) = CInt(dataLengths(i))
            retTotalLength = retTotalLength + retLengths(i)
        Next
        Return True
    End Function

    ''' <summary>
    ''' File form of TIFstream_GetImageOffsetArray, for the first maxImages images (0 = all).
    ''' </summary>
    Public Function TIFread_GetImageOffsetArray(ByVal tifFileName As String, ByRef retOffsets() As Long, ByRef retImageCount As Integer, ByVal maxImages As Integer) As Boolean
        Using tifFile As New FileStream(tifFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return TIFstream_GetImageOffsetArray(tifFile, retOffsets, tifFile.Length, retImageCount, 0, maxImages)
        End Using
    End Function

    ''' <summary>
    ''' File form of TIFstream_GetImageInfo.
    ''' </summary>
    Public Function TIFread_GetImageInfo(ByVal tifFileName As String, ByVal ifdOffset As Long, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer, ByRef retBitsPerPixel As Integer, ByRef retStructure As String) As Boolean
        Using tifFile As New FileStream(tifFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return TIFstream_GetImageInfo(tifFile, ifdOffset, retWidth, retHeight, retDPIx, retDPIy, retBitsPerPixel, retStructure)
        End Using
    End Function

    ''' <summary>
    ''' File form of TIFstream_GetImageDataPositions; the positions are 0-based file offsets.
    ''' </summary>
    Public Function TIFread_GetImageDataPositions(ByVal tifFileName As String, ByVal ifdOffset As Long, ByRef retOffsets() As Long, ByRef retLengths() As Integer, ByRef retCount As Integer, ByRef retTotalLength As Integer) As Boolean
        Using tifFile As New FileStream(tifFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return TIFstream_GetImageDataPositions(tifFile, ifdOffset, retOffsets, retLengths, retCount, retTotalLength)
        End Using
    End Function

    ''' <summary>
    ''' For a CCITT image: retCCITTtype 1 = Group 3 one-dimensional, 2 = Group 3 two-dimensional,
    ''' 4 = Group 4, 0 = other compression; retWhiteIsZero 1 where PhotometricInterpretation is 0
    ''' (set bits are black), else 0. False for images that are not CCITT coded.
    ''' </summary>
    Public Function TIFread_GetImageCCITTflags(ByVal tifFileName As String, ByVal ifdOffset As Long, ByRef retCCITTtype As Integer, ByRef retWhiteIsZero As Integer) As Boolean
        Dim tagValues() As Long

        Using tifFile As New FileStream(tifFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            retCCITTtype = 0
            tagValues = TIF_GetTagValues(tifFile, ifdOffset, 259)
            If Not tagValues Is Nothing Then
                If tagValues(0) = 4 Then retCCITTtype = 4
                If tagValues(0) = 3 Then
                    retCCITTtype = 1
                    tagValues = TIF_GetTagValues(tifFile, ifdOffset, 292)
                    If Not tagValues Is Nothing AndAlso (tagValues(0) And 1) = 1 Then retCCITTtype = 2
                End If
            End If
            retWhiteIsZero = 1
            tagValues = TIF_GetTagValues(tifFile, ifdOffset, 262)
            If Not tagValues Is Nothing AndAlso tagValues(0) <> 0 Then retWhiteIsZero = 0
        End Using
        Return retCCITTtype <> 0
    End Function

    'DPI from a RATIONAL resolution (numerator, denominator) and ResolutionUnit (2 inch, 3 cm)
    Private Function TIF_GetDPI(ByVal resValues() As Long, ByVal resUnit As Long) As Integer
        If resValues Is Nothing OrElse resValues.Length < 2 OrElse resValues(1) = 0 OrElse resValues(0) = 0 Then Return 96
        If resUnit = 3 Then Return CInt(resValues(0) / resValues(1) * 2.54)
        If resUnit = 1 Then Return 96
        Return CInt(resValues(0) / resValues(1))
    End Function

    'The values of tagID in the IFD at ifdOffset (a RATIONAL gives numerator and denominator of
    'each value), or Nothing where the IFD lacks it
    Private Function TIF_GetTagValues(ByVal tifStream As Stream, ByVal ifdOffset As Long, ByVal tagID As Integer) As Long()
        Dim isMotorola As Boolean = (TIF_ReadValue(tifStream, 0, 2, False) = &H4D4D)
        Dim entryCount As Integer
        Dim entryNo As Integer
        Dim entryPos As Long
        Dim valCount As Long
        Dim valSize As Integer
        Dim valPos As Long
        Dim retValues() As Long
        Dim i As Integer

        entryCount = CInt(TIF_ReadValue(tifStream, ifdOffset, 2, isMotorola))
        For entryNo = 0 To entryCount - 1
            entryPos = ifdOffset + 2 + entryNo * 12
            If TIF_ReadValue(tifStream, entryPos, 2, isMotorola) = tagID Then
                valCount = TIF_ReadValue(tifStream, entryPos + 4, 4, isMotorola)
                Select Case TIF_ReadValue(tifStream, entryPos + 2, 2, isMotorola)
                    Case 3, 8 : valSize = 2
                    Case 4, 9 : valSize = 4
                    Case 5, 10 : valSize = 4 : valCount = valCount * 2
                    Case Else : valSize = 1
                End Select
                valPos = entryPos + 8
                If valCount * valSize > 4 Then valPos = TIF_ReadValue(tifStream, entryPos + 8, 4, isMotorola)
                If valCount < 1 Then Return Nothing
                ReDim retValues(CInt(valCount) - 1)
                For i = 0 To CInt(valCount) - 1
                    retValues(i) = TIF_ReadValue(tifStream, valPos + i * valSize, valSize, isMotorola)
                Next
                Return retValues
            End If
        Next
        Return Nothing
    End Function

    'unsigned value of byteCount bytes at streamPos, in the file's byte order ("MM" = Motorola)
    Private Function TIF_ReadValue(ByVal tifStream As Stream, ByVal streamPos As Long, ByVal byteCount As Integer, ByVal isMotorola As Boolean) As Long
        Dim valBytes(byteCount - 1) As Byte
        Dim retValue As Long = 0
        Dim i As Integer

        tifStream.Position = streamPos
        If tifStream.Read(valBytes, 0, byteCount) < byteCount Then Return 0
        For i = 0 To byteCount - 1
            If isMotorola Then
                retValue = (retValue << 8) Or valBytes(i)
            Else
                retValue = retValue Or (CLng(valBytes(i)) << (8 * i))
            End If
        Next
        Return retValue
    End Function

#End Region

End Module
