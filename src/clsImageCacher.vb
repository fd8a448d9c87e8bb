''' <summary>
''' Caches image byte data so that identical images are stored once and found again by index.
''' AddImage_Unique hashes the data with SHA-256, checks the first entry with an equal hash byte by
''' byte, and stores a new entry only when none matches, returning the index either way. Entries
''' live in a growable array of structures; ImageCache_Count marks how many are valid and
''' ImageCache_SizeInBytes totals their data. Indices handed out by the add and find methods are
''' what GetItemInfo_ByIndex reads, and they stay valid only until the size cap forces a reset or
''' Clear is called.
''' </summary>
Public Class clsImageCacher
    Implements IDisposable

    ''' <summary>
    ''' One cache entry; its data and hash arrays are copies owned by the cache.
    ''' </summary>
    Private Structure CachedImageInfo
        Dim outImageUniqueID As String
        Dim outImageName As String
        Dim inpImageFileOffset As Long
        Dim imgWidth As Integer
        Dim imgHeight As Integer
        Dim imgBitDepth As Integer
        Dim imgDataBytes() As Byte
        Dim imgDataLen As Integer
        Dim imgDataHashBytes() As Byte
        Dim imgIsPattern As Boolean
    End Structure

    Private ImageCache_MaxNumberOfImages As Integer = Integer.MaxValue - 1
    ''' <summary>
    ''' Once the stored data total exceeds this, the next add drops every entry rather than evicting
    ''' single ones.
    ''' </summary>
    Private ImageCache_MaxSizeBytes As Long = 200000000
    ''' <summary>
    ''' Data shorter than this is never stored; adding it returns -1.
    ''' </summary>
    Private ImageCache_MinSizeToCache As Integer = 1000
    ''' <summary>
    ''' Starts with 101 slots and grows in steps of 100.
    ''' </summary>
    Private ImageCache_Array(0 To 100) As CachedImageInfo
    Private ImageCache_Count As Integer = 0
    Private ImageCache_SizeInBytes As Long = 0
    Dim ImageCache_SecurityProvider As New System.Security.Cryptography.SHA256CryptoServiceProvider

    ''' <summary>
    ''' itemIndex should come from an add or find call; data and hash are returned as copies, so the
    ''' caller cannot alter the cached entry.
    ''' </summary>
    Public Sub GetItemInfo_ByIndex(itemIndex As Integer, ByRef imgDataBytes() As Byte, ByRef imgDataNumBytes As Integer, ByRef imgHashBytes() As Byte,
                                         ByRef imgWidth As Integer, ByRef imgHeight As Integer, ByRef imgBPP As Integer,
                                         ByRef inpFileOffset As Long, ByRef outImageUniqueID As String, ByRef outImageName As String)

        imgBPP = ImageCache_Array(itemIndex).imgBitDepth
        imgDataNumBytes = ImageCache_Array(itemIndex).imgDataLen
        imgHeight = ImageCache_Array(itemIndex).imgHeight
        imgWidth = ImageCache_Array(itemIndex).imgWidth
        inpFileOffset = ImageCache_Array(itemIndex).inpImageFileOffset
        outImageName = ImageCache_Array(itemIndex).outImageName
        outImageUniqueID = ImageCache_Array(itemIndex).outImageUniqueID

        ' Only imgDataLen bytes are copied out, matching the length stored at add time.
        ReDim imgDataBytes(0 To imgDataNumBytes - 1)
        Array.Copy(ImageCache_Array(itemIndex).imgDataBytes, 0, imgDataBytes, 0, imgDataNumBytes)

        ReDim imgHashBytes(0 To ImageCache_Array(itemIndex).imgDataHashBytes.Length - 1)
        Array.Copy(ImageCache_Array(itemIndex).imgDataHashBytes, 0, imgHashBytes, 0, imgHashBytes.Length)

    End Sub

    ''' <summary>
    ''' The hash computed during the search is handed on to the add, so the data is hashed only once
    ''' per call.
    ''' </summary>
    Public Function AddImage_Unique(ByRef imgDataBytes() As Byte, imgDataNumBytes As Integer,
                                        imgWidth As Integer, imgHeight As Integer, imgBPP As Integer, inpFileOffset As Long,
                                        outImageUniqueID As String, outImageName As String) As Integer

        Dim imgHash(0 To 0) As Byte
        Dim matchIdx As Integer = Me.FindMatchIdx_ByImageData(imgDataBytes, imgDataNumBytes, imgHash)

        If (matchIdx = -1) Then
            matchIdx = AddImage_WithHash(imgDataBytes, imgDataNumBytes, imgHash,
                                         imgWidth, imgHeight, imgBPP, inpFileOffset, outImageUniqueID, outImageName)
        End If

        Return matchIdx
    End Function
    Private Function AddImage_WithHash(ByRef imgDataBytes() As Byte, imgDataNumBytes As Integer, ByRef imgHashBytes() As Byte,
                                 imgWidth As Integer, imgHeight As Integer, imgBPP As Integer,
                    inpFileOffset As Long, outImageUniqueID As String, outImageName As String) As Integer
        Dim outIdx As Integer

        If (imgDataNumBytes < ImageCache_MinSizeToCache) Then Return -1
        ' After this reset, earlier indices point at whatever is stored next in those slots.
        If (ImageCache_SizeInBytes > ImageCache_MaxSizeBytes) Then
            ImageCache_Count = 0
            ImageCache_SizeInBytes = 0
            ReDim Preserve ImageCache_Array(0 To 100)
        End If
        ' Grows when full, e.g. count 101 with 101 slots becomes 202 slots.
        If (ImageCache_Count >= ImageCache_Array.Length) Then
            ReDim Preserve ImageCache_Array(0 To ImageCache_Count + 100)
        End If

        ImageCache_Array(ImageCache_Count).imgBitDepth = imgBPP
        ImageCache_Array(ImageCache_Count).imgDataLen = imgDataNumBytes
        ImageCache_Array(ImageCache_Count).imgHeight = imgHeight
        ImageCache_Array(ImageCache_Count).imgWidth = imgWidth
        ImageCache_Array(ImageCache_Count).inpImageFileOffset = inpFileOffset
        ImageCache_Array(ImageCache_Count).outImageName = outImageName
        ImageCache_Array(ImageCache_Count).outImageUniqueID = outImageUniqueID

        ReDim ImageCache_Array(ImageCache_Count).imgDataBytes(0 To imgDataNumBytes - 1)
        Array.Copy(imgDataBytes, 0, ImageCache_Array(ImageCache_Count).imgDataBytes, 0, imgDataNumBytes)

        ReDim ImageCache_Array(ImageCache_Count).imgDataHashBytes(0 To imgHashBytes.Length - 1)
        Array.Copy(imgHashBytes, 0, ImageCache_Array(ImageCache_Count).imgDataHashBytes, 0, imgHashBytes.Length)

        outIdx = ImageCache_Count
        ImageCache_Count += 1
        ' The size total counts only image data bytes, not hashes or other fields.
        ImageCache_SizeInBytes += imgDataNumBytes

        Return outIdx
    End Function

    ''' <summary>
    ''' Arrays of different lengths never match; otherwise every byte is compared.
    ''' </summary>
    Private Function ArrayB_Compare(ByRef byteArray1() As Byte, ByRef byteArray2() As Byte) As Boolean
        If (byteArray1.Length <> byteArray2.Length) Then Return False
        Dim i As Integer
        For i = 0 To byteArray1.Length - 1
            If (Not byteArray1(i) = byteArray2(i)) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function GetHashFromBytes(ByRef imgBytes() As Byte, imgNumBytes As Integer) As Byte()
        ' Only the first imgNumBytes bytes are hashed, so buffer contents past that length do not
        ' affect matching.
        Return ImageCache_SecurityProvider.ComputeHash(imgBytes, 0, imgNumBytes)
    End Function

    ''' <summary>
    ''' Linear scan; the lowest matching index wins if several entries share an offset.
    ''' </summary>
    Public Function FindMatchIdx_ByInpOffset(imgInpFileOffset As Long) As Integer
        Dim i As Integer
        For i = 0 To ImageCache_Count - 1
            If (ImageCache_Array(i).inpImageFileOffset = imgInpFileOffset) Then Return i
        Next
        Return -1
    End Function

    Public Function FindMatchIdx_ByUniqueID(imgUniqueID As String) As Integer
        Dim i As Integer
        For i = 0 To ImageCache_Count - 1
            If (ImageCache_Array(i).outImageUniqueID = imgUniqueID) Then Return i
        Next
        Return -1
    End Function

    Public Function FindMatchIdx_ByImageData(ByRef imgBytes() As Byte, imgNumBytes As Integer, ByRef retImgHash As Byte()) As Integer

        'determine the hash first
        retImgHash = GetHashFromBytes(imgBytes, imgNumBytes)

        Dim matchIdx As Integer = -1
        ' Only the first entry with an equal hash is checked; if its bytes differ, the search
        ' reports no match.
        matchIdx = FindMatchIdx_ByHash(retImgHash, matchIdx + 1)
        If (matchIdx = -1) Then Return -1

        'by here, we found a hash match, so now compare the bytes, and verify that we have a complete match
        Dim imgBytesUsed(0 To imgNumBytes - 1) As Byte
        ' The input is trimmed to imgNumBytes because the byte comparison requires equal lengths
        ' and the caller's buffer may be longer.
        Array.Copy(imgBytes, 0, imgBytesUsed, 0, imgNumBytes)
        Dim Equal As Boolean = ArrayB_Compare(ImageCache_Array(matchIdx).imgDataBytes, imgBytesUsed)
        If (Equal = False) Then
            Return -1
        End If

        Return matchIdx

    End Function

    Private Function FindMatchIdx_ByHash(ByRef imgHashBytes() As Byte, startIdx As Integer) As Integer
        Dim Matched As Boolean = False
        Dim i As Integer
        For i = startIdx To ImageCache_Count - 1
            Matched = ArrayB_Compare(imgHashBytes, ImageCache_Array(i).imgDataHashBytes)
            If (Matched) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Drops each entry's data and shrinks the array to one slot; the growth step in the add path
    ''' restores capacity later.
    ''' </summary>
    Public Sub Clear()
        Dim i As Integer
        For i = 0 To ImageCache_Count - 1
            ImageCache_Array(i).imgDataBytes = New Byte() {0}
        Next
        ReDim ImageCache_Array(0 To 0)
        ImageCache_Count = 0
        ImageCache_SizeInBytes = 0
    End Sub

    Public Sub New()
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' The hash provider is disposed only when disposing is True, while Clear runs in both cases;
    ''' disposedValue prevents a second run.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects)
                ImageCache_SecurityProvider.Dispose()
            End If

            ' free unmanaged resources (unmanaged objects)
            Clear()
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
