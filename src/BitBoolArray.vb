''' <summary>
''' Stores a growable sequence of bits as a Boolean array, keeping the logical bit count
''' (prvLength_Bits) separate from the backing array's capacity. Bits come in through the
''' constructors and the Append overloads. Sources are Booleans, "0"/"1" strings, other instances,
''' or bytes expanded most significant bit first. Bits leave through GetBits, ToBitString,
''' ToBoolArray and ToByteArray, which packs them back most significant bit first. When capacity is
''' short, appends grow the array to about twice the needed size, so repeated appends rarely
''' reallocate. SetBit, GetBit, GetBits and CompareSection index the backing array directly, so only
''' its capacity bounds them, not the logical length.
''' </summary>
Class BitBoolArray
    ''' <summary>
    ''' Mask table indexed by bit position, index 0 being the least significant bit; ToByteArray
    ''' uses 7 minus the position so the first bit lands in the high bit.
    ''' </summary>
    Private BitBoolArray_2powers() As Byte = {1, 2, 4, 8, 16, 32, 64, 128}

    ''' <summary>
    ''' Logical number of bits in use; slots of prvBools past this count are spare capacity.
    ''' </summary>
    Dim prvLength_Bits As Integer = 0
    Dim prvBools(0) As Boolean

    Const arrayGrowthMultiplier As Integer = 2
    Const char0 As Char = "0"c
    Const char1 As Char = "1"c

    Public Property Length() As Integer
        Get
            Length = prvLength_Bits
        End Get
        Set(ByVal Value As Integer)
            ' Not growing only changes the logical count and leaves old values in the spare slots.
            ' Growing within capacity clears the newly exposed slots so they read False. Growing
            ' past capacity reallocates to twice the request, e.g. 10 bits gives a 20-slot array
            ' whose new slots default to False.
            If Value <= prvLength_Bits Then
            ElseIf Value < prvBools.Length Then
                Call SetRangeToFalse(prvLength_Bits, Value - prvLength_Bits + 1)
            Else
                Dim extLen As Integer = Value * arrayGrowthMultiplier
                ReDim Preserve prvBools(extLen - 1)
            End If
            prvLength_Bits = Value
        End Set
    End Property

    ''' <summary>
    ''' Reserves initialLength slots but starts with zero logical bits; with the default 0 the ReDim
    ''' gives an empty array, which the Append overloads enlarge on first use.
    ''' </summary>
    Sub New(Optional ByVal initialLength As Integer = 0)
        'NOTE: copy constructor defined seperately

        ReDim prvBools(initialLength - 1)
        prvLength_Bits = 0
    End Sub

    ''' <summary>
    ''' The copied slice becomes both capacity and logical length; -1 takes everything from
    ''' inpStartIdx to the end, e.g. a 10-element array from start 3 gives 7 bits.
    ''' </summary>
    Sub New(ByRef boolArray() As Boolean, Optional ByVal inpStartIdx As Integer = 0, Optional ByVal numBools As Integer = -1)
        If numBools = -1 Then numBools = boolArray.Length - inpStartIdx

        ReDim prvBools(numBools - 1)
        Array.Copy(boolArray, inpStartIdx, prvBools, 0, numBools)

        prvLength_Bits = numBools
    End Sub


#Region "New - Byte [] with RowStride-Padding"
    ''' <summary>
    ''' Works on a copy so the caller's array is not the one handed to the helper; each byte left in
    ''' the copy is then expanded into 8 bits, most significant first.
    ''' </summary>
    Public Sub New(ByRef inpImageBytes() As Byte, ByVal imgWidth As Integer, ByVal imgStrideBytesABS As Integer)
        Dim imgBytes(inpImageBytes.Length - 1) As Byte
        Array.Copy(inpImageBytes, imgBytes, inpImageBytes.Length)
        Call modFileAPI.ArrayB_RemoveImageRowPadding(imgBytes, 1, imgWidth, imgStrideBytesABS)

        prvLength_Bits = 0
        Call Append(imgBytes, 0, imgBytes.Length)
    End Sub
#End Region ' New - Byte [] with RowStride-Padding

    Public Sub SetBit(ByVal bitIdx As Integer, ByVal bitValue As Boolean)
        prvBools(bitIdx) = bitValue
    End Sub
    Public Function GetBit(ByVal bitIdx As Integer) As Boolean
        GetBit = prvBools(bitIdx)
    End Function
    ''' <summary>
    ''' Reuses retBits only when it already has exactly numBitsToGet elements, otherwise allocates a
    ''' new array.
    ''' </summary>
    Public Sub GetBits(ByVal bitIdx As Integer, ByVal numBitsToGet As Integer, ByRef retBits() As Boolean)
        If retBits Is Nothing OrElse Not retBits.Length = numBitsToGet Then ReDim retBits(numBitsToGet - 1)
        Array.Copy(prvBools, bitIdx, retBits, 0, retBits.Length)
    End Sub

    ''' <summary>
    ''' The result is always a new instance whose capacity and length both equal numBitsToGet.
    ''' </summary>
    Public Sub GetBits(ByVal bitIdx As Integer, ByVal numBitsToGet As Integer, ByRef retBitBoolArray As BitBoolArray)
        Dim tmpBools(numBitsToGet - 1) As Boolean
        Array.Copy(prvBools, bitIdx, tmpBools, 0, tmpBools.Length)

        retBitBoolArray = New BitBoolArray(tmpBools)
    End Sub
    Public Sub GetBits(ByVal bitIdx As Integer, ByVal numBitsToGet As Integer, ByRef retBitStr As String)
        Dim sbBits As New System.Text.StringBuilder
        For k As Integer = bitIdx To bitIdx + numBitsToGet - 1
            If prvBools(k) Then
                sbBits.Append(char1)
            Else
                sbBits.Append(char0)
            End If
        Next k
        retBitStr = sbBits.ToString()
    End Sub
    ''' <summary>
    ''' Always allocates a new array; the characters match the string overload.
    ''' </summary>
    Public Sub GetBits(ByVal bitIdx As Integer, ByVal numBitsToGet As Integer, ByRef retChars() As Char)
        ReDim retChars(numBitsToGet - 1)
        For k As Integer = 0 To numBitsToGet - 1
            If prvBools(bitIdx + k) Then
                retChars(k) = char1
            Else
                retChars(k) = char0
            End If
        Next k
    End Sub
    ''' <summary>
    ''' Flips each bit in the range bitIdx to bitIdx + numBitsToInvert - 1; the logical length does
    ''' not change.
    ''' </summary>
    Public Sub InvertBits(ByVal bitIdx As Integer, ByVal numBitsToInvert As Integer)
        For k As Integer = bitIdx To bitIdx + numBitsToInvert - 1
            prvBools(k) = Not prvBools(k)
        Next k
    End Sub

    ''' <summary>
    ''' Reads the source's backing array directly; -1 takes the source's logical bits from
    ''' bitStartIdx to its end, not its spare capacity.
    ''' </summary>
    Public Sub Append(ByVal bitsToAdd As BitBoolArray, Optional ByVal bitStartIdx As Integer = 0, Optional ByVal numBitsToAdd As Integer = -1)
        If numBitsToAdd = -1 Then numBitsToAdd = bitsToAdd.prvLength_Bits - bitStartIdx
        Call Append(bitsToAdd.prvBools, bitStartIdx, numBitsToAdd)
    End Sub
    ''' <summary>
    ''' ReDim takes an upper bound, so growth gives newBitsLen*2+1 slots, e.g. 5 existing plus 3
    ''' appended gives 8 bits and 17 slots; new bits are copied in at the old logical end.
    ''' </summary>
    Public Sub Append(ByVal boolsToAdd() As Boolean, Optional ByVal bitStartIdx As Integer = 0, Optional ByVal numBitsToAdd As Integer = -1)
        If numBitsToAdd = -1 Then numBitsToAdd = boolsToAdd.Length - bitStartIdx
        Dim newBitsLen As Integer = prvLength_Bits + numBitsToAdd
        If prvBools.Length < newBitsLen Then
            ReDim Preserve prvBools(newBitsLen * arrayGrowthMultiplier)
        End If
        Array.Copy(boolsToAdd, bitStartIdx, prvBools, prvLength_Bits, numBitsToAdd)
        prvLength_Bits = newBitsLen
    End Sub
    Public Sub Append(ByVal strBitsToAdd As String, Optional ByVal bitStartIdx As Integer = 0, Optional ByVal numBitsToAdd As Integer = -1)
        If numBitsToAdd = -1 Then numBitsToAdd = strBitsToAdd.Length - bitStartIdx
        Dim newBitsLen As Integer = prvLength_Bits + numBitsToAdd
        If prvBools.Length < newBitsLen Then
            ReDim Preserve prvBools(newBitsLen * arrayGrowthMultiplier)
        End If

        For k As Integer = 0 To numBitsToAdd - 1
            ' Only "1" becomes True; every other character, including "0", becomes False.
            prvBools(prvLength_Bits + k) = (strBitsToAdd.Chars(bitStartIdx + k) = char1)
        Next k

        prvLength_Bits = newBitsLen
    End Sub

#Region "Append Bytes in Method 2"
    ''' <summary>
    ''' byteStartIdx and numBytesToAdd count bytes, not bits; each byte becomes 8 bits, most
    ''' significant first, so byte 160 (binary 10100000) appends 1,0,1,0,0,0,0,0.
    ''' </summary>
    Public Sub Append(ByRef byteArray() As Byte, Optional ByVal byteStartIdx As Integer = 0, Optional ByVal numBytesToAdd As Integer = -1)
        If numBytesToAdd = -1 Then numBytesToAdd = byteArray.Length - byteStartIdx

        Dim numBitsToAdd As Integer = numBytesToAdd * 8
        Dim firstBitIdx As Integer = prvLength_Bits
        Dim newBitsLen As Integer = prvLength_Bits + numBitsToAdd
        Dim BytePos, bitPosInByte, bitCtr As Integer
        If prvBools.Length < newBitsLen Then
            ReDim Preserve prvBools(newBitsLen * arrayGrowthMultiplier)
        End If

        bitCtr = firstBitIdx

        For BytePos = byteStartIdx To byteStartIdx + numBytesToAdd - 1
            For bitPosInByte = 7 To 0 Step -1
                ' The masked value equals the mask only when that bit is set.
                If (byteArray(BytePos) And Me.BitBoolArray_2powers(bitPosInByte)) = Me.BitBoolArray_2powers(bitPosInByte) Then
                    prvBools(bitCtr) = True
                Else
                    prvBools(bitCtr) = False
                End If
                bitCtr += 1
            Next bitPosInByte
        Next BytePos
        prvLength_Bits = newBitsLen
    End Sub
#End Region ' Append Bytes in Method 2

    ''' <summary>
    ''' Drops all content and shrinks capacity back to a single slot.
    ''' </summary>
    Public Sub Clear()
        ReDim prvBools(0)
        prvLength_Bits = 0
    End Sub

    ''' <summary>
    ''' Works on the backing array only; the logical length is unaffected.
    ''' </summary>
    Public Sub SetRangeToFalse(ByVal startIdx As Integer, ByVal clearLen As Integer)
        Array.Clear(prvBools, startIdx, clearLen)
    End Sub

    ''' <summary>
    ''' Returns False at the first differing position; a compareLen of zero or less skips the loop
    ''' and returns True.
    ''' </summary>
    Public Function CompareSection(ByVal startPos As Integer, ByVal bits2() As Boolean, ByVal bits2startIdx As Integer, ByVal compareLen As Integer) As Boolean
        For k As Integer = 0 To compareLen - 1
            If prvBools(startPos + k) <> bits2(bits2startIdx + k) Then Return False
        Next k
        Return True
    End Function
    Public Function CompareSection(ByVal startPos As Integer, ByVal bits2 As BitBoolArray, ByVal bits2startIdx As Integer, ByVal compareLen As Integer) As Boolean
        For k As Integer = 0 To compareLen - 1
            If prvBools(startPos + k) <> bits2.prvBools(bits2startIdx + k) Then Return False
        Next k
        Return True
    End Function
    Public Function CompareSection(ByVal startPos As Integer, ByVal bits2 As String, ByVal bits2startIdx As Integer, ByVal compareLen As Integer) As Boolean
        For k As Integer = 0 To compareLen - 1
            If prvBools(startPos + k) Then
                ' A set bit must meet "1" and a clear bit "0", so any other character fails either
                ' way.
                If bits2.Chars(bits2startIdx + k) <> char1 Then Return False
            Else
                If bits2.Chars(bits2startIdx + k) <> char0 Then Return False
            End If
        Next k
        Return True
    End Function
    ''' <summary>
    ''' Returns the first index at or after startPos (negatives clamped to 0) that holds valToFind,
    ''' or -1 if none occurs before the logical length. With findTransition, the match must also
    ''' differ from the bit before it, and index 0 counts False as its predecessor. For bits
    ''' 1,1,0,1, searching True from 1 returns 3, since index 1 follows another 1.
    ''' </summary>
    Public Function FindValue(ByVal startPos As Integer, ByVal valToFind As Boolean, Optional findTransition As Boolean = False) As Integer
        If startPos < 0 Then startPos = 0
        Dim stopPos As Integer = prvLength_Bits

        Dim prevVal As Boolean = False
        For k As Integer = startPos To stopPos - 1
            If prvBools(k) = valToFind Then
                If findTransition = False Then
                    Return k
                Else 'if must find a transition
                    If k > 0 Then prevVal = prvBools(k - 1) Else prevVal = False
                    If prevVal <> valToFind Then Return k
                End If
            End If
        Next k
        Return -1
    End Function

    ''' <summary>
    ''' A numBitsToWrite below 1 means the whole source length. Length grows only when the backing
    ''' array is too small, so writes inside capacity but past the logical end leave Length
    ''' unchanged.
    ''' </summary>
    Public Sub SetBits(ByRef bitsToAdd As BitBoolArray, ByVal outStartIdx As Integer, Optional ByVal numBitsToWrite As Integer = -1)
        If numBitsToWrite < 1 Then numBitsToWrite = bitsToAdd.Length
        If prvBools.Length < outStartIdx + numBitsToWrite Then Me.Length = outStartIdx + numBitsToWrite
        For k As Integer = 0 To numBitsToWrite - 1
            prvBools(outStartIdx + k) = bitsToAdd.prvBools(k)
        Next k
    End Sub
    ''' <summary>
    ''' The source is always read from its index 0.
    ''' </summary>
    Public Sub SetBits(ByRef bitsToAdd() As Boolean, ByVal outStartIdx As Integer, Optional ByVal numBitsToWrite As Integer = -1)
        If numBitsToWrite < 1 Then numBitsToWrite = bitsToAdd.Length
        If prvBools.Length < outStartIdx + numBitsToWrite Then Me.Length = outStartIdx + numBitsToWrite
        For k As Integer = 0 To numBitsToWrite - 1
            prvBools(outStartIdx + k) = bitsToAdd(k)
        Next k
    End Sub
    Public Sub SetBits(ByVal bitsToAdd As String, ByVal outStartIdx As Integer, Optional ByVal numBitsToWrite As Integer = -1)
        If numBitsToWrite < 1 Then numBitsToWrite = bitsToAdd.Length
        If prvBools.Length < outStartIdx + numBitsToWrite Then Me.Length = outStartIdx + numBitsToWrite
        For k As Integer = 0 To numBitsToWrite - 1
            prvBools(outStartIdx + k) = (bitsToAdd.Chars(k) = BitBoolArray.char1)
        Next k
    End Sub
    ''' <summary>
    ''' The default -1 reads from startIdx to the logical end; otherwise exactly numBitsToRead
    ''' characters.
    ''' </summary>
    Public Function ToBitString(Optional ByVal startIdx As Integer = 0, Optional ByVal numBitsToRead As Integer = -1) As String
        If IsNothing(prvBools) Then Return ""
        Dim sb As New System.Text.StringBuilder

        Dim stopPos As Integer = prvLength_Bits - 1
        If numBitsToRead > -1 Then stopPos = startIdx + numBitsToRead - 1

        For k As Integer = startIdx To stopPos
            If prvBools(k) Then
                sb.Append(char1)
            Else
                sb.Append(char0)
            End If
        Next k
        Return sb.ToString
    End Function
    Public Function ToBitArray() As System.Collections.BitArray
        ' Built from the whole backing array, so the result's length is the capacity, not the
        ' logical length.
        Return New System.Collections.BitArray(prvBools)
    End Function
    Public Function ToBoolArray() As Boolean()
        ' Copies only the logical bits.
        Dim retBools(prvLength_Bits - 1) As Boolean
        Array.Copy(prvBools, 0, retBools, 0, retBools.Length)
        Return retBools
    End Function

    ''' <summary>
    ''' Packs the first numBits bits (all logical bits when numBits &lt; 1) into bytes, the first
    ''' bit in the most significant position. The byte count rounds up: 10 bits gives 10\8 = 1 and
    ''' 10/8 = 1.25 &gt; 1, so 2 bytes, the second holding bits 8 and 9 in its top two positions.
    ''' </summary>
    Public Sub ToByteArray(ByVal numBits As Integer, ByRef retBytes() As Byte)
        If numBits < 1 Then numBits = prvLength_Bits
        Dim tmpPos As Integer = 0

        Dim numBytes As Integer = numBits \ 8
        Dim testRemainder As Double = numBits / 8
        If testRemainder > numBytes Then numBytes += 1
        ReDim retBytes(numBytes - 1)

        Dim bytePos, bitsPosInByte As Integer
        Dim newByte As Byte
        For bytePos = 0 To numBytes - 1
            newByte = CByte(0)
            For bitsPosInByte = 0 To 7
                ' Leaving early past numBits keeps the low bits of a partial final byte at zero.
                If tmpPos + bitsPosInByte >= numBits Then GoTo partialByte
                If prvBools(tmpPos + bitsPosInByte) Then
                    newByte = CByte(newByte Or BitBoolArray_2powers(7 - bitsPosInByte))
                End If
            Next bitsPosInByte
partialByte:
            retBytes(bytePos) = newByte
            tmpPos += 8
        Next bytePos
    End Sub

End Class
