''' <summary>
''' Stores bits packed eight per byte, position 0 of each byte being its most significant bit, with
''' a logical bit count kept apart from the byte array. One byte is held in a cache (value, index
''' and covered bit range). GetBit and SetBit on a bit inside the cached byte work on the cached
''' copy only; moving to another byte first writes the cached value back into prvBytes and then
''' caches the new one. ToByteArray and GetInternalNumericArray write the cache back before handing
''' out bytes. The Append overloads raise Length first, then write each bit through SetBit.
''' </summary>
Class BitByteArray8
    Private BitByteArray_2powers() As Byte = {1, 2, 4, 8, 16, 32, 64, 128}
    ''' <summary>
    ''' Masks from most to least significant; Append uses its first entry (128) to restart at the
    ''' top bit of the next byte.
    ''' </summary>
    Private BitByteArray_2powersBkwd() As Byte = {128, 64, 32, 16, 8, 4, 2, 1}
    Private BitLongArray_2powers() As Long

    Dim prvLength_Bits As Integer = 0
    Const prvBitsPerArrayEntry As Integer = 8
    Const prvBitsPerArrayEntry_minus1 As Integer = 7
    ''' <summary>
    ''' Public; between cache write-backs, the cached byte's slot here may not hold its latest
    ''' value.
    ''' </summary>
    Public prvBytes(0) As Byte

    Const arrayGrowthMultiplier As Integer = 2

    Const char0 As Char = "0"c
    Const char1 As Char = "1"c

    Private prvCachedNumericVal As Byte = 0
    ''' <summary>
    ''' -1 means no byte is cached yet.
    ''' </summary>
    Private prvCachedNumericIdx As Integer = -1
    ''' <summary>
    ''' Starting both bounds at -1 makes the cache range test fail for every non-negative index.
    ''' </summary>
    Private prvCachedFirstBitIdx As Integer = -1
    Private prvCachedLastBitIdx As Integer = -1

    Public Property Length() As Integer
        Get
            Length = prvLength_Bits
        End Get
        Set(ByVal Value As Integer)
            ' No reallocation when Value does not exceed the current length or is below
            ' prvBytes.Length \ 8; otherwise the array is resized to (Value+8)\8 bytes, e.g. 20 or
            ' 16 bits both give 3 bytes. The logical length is set in every case.
            If Value <= prvLength_Bits OrElse Value < prvBytes.Length \ prvBitsPerArrayEntry Then
            Else
                Dim extLen As Integer = (Value + 8) \ prvBitsPerArrayEntry
                ReDim Preserve prvBytes(extLen - 1)
            End If
            prvLength_Bits = Value
        End Set
    End Property

    Sub New(Optional ByVal initialLength As Integer = 0)
        'NOTE: copy constructor defined seperately
        Dim arrayLen As Integer = (initialLength + 8) \ prvBitsPerArrayEntry

        ' Reserves initialLength bytes and starts with zero logical bits.
        ReDim prvBytes(initialLength - 1)
        prvLength_Bits = 0

        ReDim BitLongArray_2powers(64 - 1)
        For i As Integer = 0 To BitLongArray_2powers.Length - 2
            BitLongArray_2powers(i) = CLng(Math.Pow(2, i))
        Next
    End Sub

    ''' <summary>
    ''' A bit inside the cached byte changes only the cached copy. Otherwise the target byte is
    ''' updated in prvBytes, the old cached byte is written back, and the updated byte becomes the
    ''' cache. Example: bit 10 is byte 1, position 2, mask 32.
    ''' </summary>
    Public Sub SetBit(ByVal bitIdx As Integer, ByVal bitValue As Boolean)
        Dim byteIdx As Integer
        Dim idxInByte As Integer
        Dim byteMask As Byte
        Dim prevVal As Byte
        If bitIdx >= Me.prvCachedFirstBitIdx AndAlso bitIdx <= Me.prvCachedLastBitIdx Then
            Call GetMask(bitIdx, 0, byteMask)
            If bitValue Then
                Me.prvCachedNumericVal = Me.prvCachedNumericVal Or byteMask
            Else
                If (Me.prvCachedNumericVal And byteMask) = byteMask Then
                    Me.prvCachedNumericVal = Me.prvCachedNumericVal Xor byteMask
                Else
                    ' Do nothing the Bytes are already set
                End If
            End If
        Else
            Call GetByteAndIndexAndMask(bitIdx, byteIdx, idxInByte, byteMask)
            prevVal = prvBytes(byteIdx)
            If bitValue Then
                prevVal = prevVal Or byteMask
                prvBytes(byteIdx) = prevVal
            Else
                ' Xor clears only after checking that the bit is set, since Xor on a clear bit
                ' would set it.
                If (prevVal And byteMask) = byteMask Then
                    prevVal = prevVal Xor byteMask
                    prvBytes(byteIdx) = prevVal
                Else
                    ' Do nothing the Bytes are already set
                End If
            End If
            If Me.prvCachedNumericIdx >= 0 Then prvBytes(Me.prvCachedNumericIdx) = Me.prvCachedNumericVal
            Me.prvCachedNumericVal = prevVal
            Me.prvCachedNumericIdx = byteIdx
            Me.prvCachedFirstBitIdx = byteIdx * prvBitsPerArrayEntry
            Me.prvCachedLastBitIdx = Me.prvCachedFirstBitIdx + prvBitsPerArrayEntry_minus1
        End If
    End Sub

    ''' <summary>
    ''' Goes through GetBit on both instances, so each one's cache moves as the comparison proceeds.
    ''' </summary>
    Public Function CompareSection(ByVal bits1startPos As Integer, ByVal bits2 As BitByteArray8, ByVal bits2startPos As Integer, ByVal compareLen As Integer) As Boolean
        For k As Integer = 0 To compareLen - 1
            If Me.GetBit(bits1startPos + k) <> bits2.GetBit(bits2startPos + k) Then Return False
        Next k
        Return True
    End Function

    ''' <summary>
    ''' Any character other than "1" must meet a clear bit; an empty string returns True.
    ''' </summary>
    Public Function CompareToString(ByVal bitsStartPos As Integer, ByVal compareToStr As String) As Boolean
        Dim strLen As Integer = Len(compareToStr)
        Dim tmpVal As Boolean
        For k As Integer = 0 To strLen - 1
            tmpVal = GetBit(bitsStartPos + k)
            If compareToStr.Chars(k) = char1 Then
                If tmpVal = False Then Return False
            Else 'Char is a "0"
                If tmpVal = True Then Return False
            End If
        Next k
        Return True
    End Function

    ''' <summary>
    ''' The predecessor for the transition test is the previously scanned bit, starting as False. A
    ''' match right at startPos therefore counts as a transition even when the bit before it has the
    ''' same value.
    ''' </summary>
    Public Function FindValue(ByVal startPos As Integer, ByVal valToFind As Boolean, Optional ByVal findTransition As Boolean = False) As Integer
        If startPos < 0 Then startPos = 0
        Dim stopPos As Integer = prvLength_Bits

        Dim currVal, prevVal As Boolean
        prevVal = False
        For k As Integer = startPos To stopPos - 1
            currVal = GetBit(k)
            If currVal = valToFind Then
                If findTransition = False Then
                    Return k
                ElseIf prevVal <> valToFind Then
                    Return k
                End If
            End If
            prevVal = currVal
        Next k
        Return -1
    End Function

    Public Function GetBit(ByVal bitIdx As Integer) As Boolean
        Dim byteIdx As Integer
        Dim idxInByte As Integer
        Dim byteMask As Byte
        Dim tmpByte As Byte

        ' Reads within the cached byte never touch prvBytes; a miss writes the old cache back and
        ' caches the byte just read.
        If bitIdx >= Me.prvCachedFirstBitIdx AndAlso bitIdx <= Me.prvCachedLastBitIdx Then
            Call GetMask(bitIdx, 0, byteMask)
            If (Me.prvCachedNumericVal And byteMask) = byteMask Then Return True Else Return False
        Else
            Call GetByteAndIndexAndMask(bitIdx, byteIdx, idxInByte, byteMask)
            tmpByte = prvBytes(byteIdx)
            If Me.prvCachedNumericIdx >= 0 Then prvBytes(Me.prvCachedNumericIdx) = Me.prvCachedNumericVal
            Me.prvCachedNumericVal = tmpByte
            Me.prvCachedNumericIdx = byteIdx
            Me.prvCachedFirstBitIdx = byteIdx * prvBitsPerArrayEntry
            Me.prvCachedLastBitIdx = Me.prvCachedFirstBitIdx + prvBitsPerArrayEntry_minus1
            Return (tmpByte And byteMask) = byteMask
        End If
    End Function

    ''' <summary>
    ''' The byte index is the bit index minus its remainder, divided by 8; e.g. bit 13 gives
    ''' remainder 5, byte 1, mask 4.
    ''' </summary>
    Private Sub GetByteAndIndexAndMask(ByVal inpBitIdx As Integer, ByRef retByteIdx As Integer, ByRef retIdxInByte As Integer, ByRef retBitMask As Byte)
        Dim indexInByte As Integer = inpBitIdx Mod prvBitsPerArrayEntry

        retByteIdx = (inpBitIdx - indexInByte) \ prvBitsPerArrayEntry

        Call GetMask(indexInByte, retBitMask)
    End Sub

    Private Sub GetMask(ByVal inpBitIdx As Integer, ByRef retIdxInByte As Integer, ByRef retBitMask As Byte)
        Dim indexInByte As Integer = inpBitIdx Mod prvBitsPerArrayEntry
        Call GetMask(indexInByte, retBitMask)
    End Sub


    ''' <summary>
    ''' Position 0 maps to 128 down to position 7 mapping to 1; values outside 0-7 leave retBitMask
    ''' unchanged.
    ''' </summary>
    Public Sub GetMask(ByVal ByteIdxMod8 As Integer, ByRef retBitMask As Byte)
        'Bits are numbered in network (big-endian) order within each byte
        Select Case ByteIdxMod8
            Case 0 : retBitMask = 128
            Case 1 : retBitMask = 64
            Case 2 : retBitMask = 32
            Case 3 : retBitMask = 16
            Case 4 : retBitMask = 8
            Case 5 : retBitMask = 4
            Case 6 : retBitMask = 2
            Case 7 : retBitMask = 1
        End Select
    End Sub

    ''' <summary>
    ''' Uses the source's packed bytes from ToByteArray, which writes its cache back first;
    ''' bitStartIdx is a bit offset into them.
    ''' </summary>
    Public Sub Append(ByVal bitsToAdd As BitByteArray8, Optional ByVal bitStartIdx As Integer = 0, Optional ByVal numBitsToAdd As Integer = -1)
        If numBitsToAdd < 0 Then numBitsToAdd = bitsToAdd.Length - bitStartIdx
        Call Append(bitsToAdd.ToByteArray(), bitStartIdx, numBitsToAdd)
    End Sub

    ''' <summary>
    ''' Reads from bit offset bitStartIdx, most significant first; -1 takes every bit after the
    ''' offset, e.g. 2 bytes from offset 3 gives 13 bits. The mask shifts right each step and, on
    ''' reaching 0, restarts at 128 on the next byte.
    ''' </summary>
    Public Sub Append(ByVal bytesToAdd() As Byte, Optional ByVal bitStartIdx As Integer = 0, Optional ByVal numBitsToAdd As Integer = -1)
        Dim addCtr As Integer
        Dim indexInByteMask As Byte

        indexInByteMask = Me.BitByteArray_2powersBkwd(0)

        Dim byteIdx As Integer
        Dim idxInByte As Integer
        Dim bitMask As Byte
        Call GetByteAndIndexAndMask(bitStartIdx, byteIdx, idxInByte, bitMask)
        Dim currBit As Boolean
        Dim tmpVal As Byte
        If numBitsToAdd < 0 Then numBitsToAdd = bytesToAdd.Length * prvBitsPerArrayEntry - bitStartIdx
        Dim oldBitLen As Integer = Length
        Length += numBitsToAdd
        For addCtr = 0 To numBitsToAdd - 1
            tmpVal = bytesToAdd(byteIdx)
            currBit = (tmpVal And bitMask) = bitMask
            Call SetBit(oldBitLen + addCtr, currBit)
            bitMask >>= 1
            If bitMask = 0 Then bitMask = indexInByteMask : byteIdx += 1 'Roll to next byte
            bitStartIdx += 1
        Next
    End Sub

    ''' <summary>
    ''' Each character of the whole string is written, "1" as True and anything else as False.
    ''' </summary>
    Public Sub Append(ByVal strBitsToAdd As String, Optional ByVal bitStartIdx As Integer = 0, Optional ByVal numBitsToAdd As Integer = -1)
        Dim oldByteLen As Integer = Length
        If numBitsToAdd < 0 Then numBitsToAdd = strBitsToAdd.Length
        Length += numBitsToAdd
        For k As Integer = 0 To strBitsToAdd.Length - 1
            SetBit(oldByteLen + k, strBitsToAdd.Chars(k) = char1)
        Next k
    End Sub

    Public Sub Append(ByRef bitsToAdd() As Boolean, Optional ByVal bitStartIdx As Integer = 0, Optional ByVal numBitsToAdd As Integer = -1)
        Dim oldByteLen As Integer = Length
        If numBitsToAdd < 0 Then numBitsToAdd = bitsToAdd.Length
        Length += numBitsToAdd
        For k As Integer = 0 To bitsToAdd.Length - 1
            SetBit(oldByteLen + k, bitsToAdd(k))
        Next k
    End Sub
    ''' <summary>
    ''' Fills the existing retBits, which must already hold numBitsToRead entries; an empty instance
    ''' yields an empty array.
    ''' </summary>
    Public Sub GetBits(ByVal startIdx As Integer, ByVal numBitsToRead As Integer, ByRef retBits() As Boolean)
        If IsNothing(prvBytes) OrElse prvLength_Bits < 1 Then
            ReDim retBits(-1)
            Return
        End If

        Dim stopPos As Integer = startIdx + numBitsToRead - 1
        For k As Integer = 0 To numBitsToRead - 1
            retBits(k) = Me.GetBit(startIdx + k)
        Next k
    End Sub

    Public Sub GetBits(ByVal startIdx As Integer, ByVal numBitsToRead As Integer, ByRef retBits As String)
        If IsNothing(prvBytes) OrElse prvLength_Bits < 1 Then
            retBits = ""
            Return
        End If
        Dim sb As New System.Text.StringBuilder
        Call GetBits(startIdx, numBitsToRead, sb)
        retBits = sb.ToString
    End Sub

    Public Sub GetBits(ByVal startIdx As Integer, ByVal numBitsToRead As Integer, ByRef retBits As System.Text.StringBuilder)
        ' Always replaces retBits with a new builder; a numBitsToRead of -1 reads to the logical
        ' end.
        retBits = New System.Text.StringBuilder
        If IsNothing(prvBytes) OrElse prvLength_Bits < 1 Then Return

        Dim stopPos As Integer = prvLength_Bits - 1
        If numBitsToRead > -1 Then stopPos = startIdx + numBitsToRead - 1

        For k As Integer = startIdx To stopPos
            If Me.GetBit(k) Then
                retBits.Append(char1)
            Else
                retBits.Append(char0)
            End If
        Next k
    End Sub
    ''' <summary>
    ''' Writes the cache back, then returns the bytes holding the logical bits, rounded up: 13 bits
    ''' gives 1.625 &gt; 1, so 2 bytes.
    ''' </summary>
    Public Function ToByteArray() As Byte()
        If prvCachedNumericIdx >= 0 Then prvBytes(prvCachedNumericIdx) = prvCachedNumericVal
        Dim testRemainder As Double = prvLength_Bits / prvBitsPerArrayEntry
        Dim usedBytes As Integer = prvLength_Bits \ prvBitsPerArrayEntry
        If testRemainder > usedBytes Then usedBytes += 1
        Dim retBytes(usedBytes - 1) As Byte
        Array.Copy(prvBytes, 0, retBytes, 0, Math.Min(prvBytes.Length, retBytes.Length))
        Return retBytes
    End Function
    ''' <summary>
    ''' Returns the internal array itself, not a copy, after writing the cache back; numBytesUsed is
    ''' the rounded-up count of bytes holding logical bits.
    ''' </summary>
    Public Function GetInternalNumericArray(ByRef numBytesUsed As Integer) As Byte()
        If prvCachedNumericIdx >= 0 Then prvBytes(prvCachedNumericIdx) = prvCachedNumericVal
        Dim testRemainder As Double = prvLength_Bits / prvBitsPerArrayEntry
        numBytesUsed = prvLength_Bits \ prvBitsPerArrayEntry
        If testRemainder > numBytesUsed Then numBytesUsed += 1
        Return prvBytes
    End Function
End Class
