''' <summary>
''' The rules the parts rest on when they read and write through modFileAPI file numbers.
''' </summary>
Public Class FileAPITests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own GUID-named file, which
    ''' Dispose removes afterwards.
    ''' </summary>
    Private ReadOnly tmpName As String = Path.Combine(Path.GetTempPath(), "fileapi_" & Guid.NewGuid().ToString("N") & ".bin")

    Public Sub Dispose() Implements IDisposable.Dispose
        If File.Exists(tmpName) Then File.Delete(tmpName)
    End Sub

    Private Function OpenNew() As Integer
        Dim fn As Integer
        Assert.True(modFileAPI.FileNum_OpenOUTPUT(tmpName, fn))
        ' File numbers start at 1; closing 0 or -1 elsewhere in these tests is accepted as a
        ' no-op.
        Assert.True(fn >= 1)
        Return fn
    End Function

    <Fact>
    Public Sub Offsets_CountFrom1_AndMinus1IsTheCurrentPosition()
        Dim fn As Integer = OpenNew()
        modFileAPI.FileNum_Binary_PutString(fn, 1, "AB")
        ' An offset of -1 writes at the current position, which lies just after "AB", so "CD"
        ' lands at offsets 3 and 4.
        modFileAPI.FileNum_Binary_PutString(fn, -1, "CD")
        ' The file size + 1 is the offset just past the last byte, which appends "E" and makes the
        ' file "ABCDE".
        modFileAPI.FileNum_Binary_PutString(fn, modFileAPI.FileNum_GetFileSize(fn) + 1, "E")
        Assert.Equal(5L, modFileAPI.FileNum_GetFileSize(fn))

        Dim s As String = New String(Chr(0), 2)
        ' A length of -1 takes the length from the string passed in, here 2 characters, so reading
        ' from offset 2 gives "BC" and leaves the position at 4.
        modFileAPI.FileNum_Binary_GetString(fn, 2, -1, s)
        Assert.Equal("BC", s)
        ' Reading one character at the current position gives "D"; "E" is still unread, so the
        ' file is not yet at EOF.
        modFileAPI.FileNum_Binary_GetString(fn, -1, 1, s)
        Assert.Equal("D", s)
        Assert.False(modFileAPI.FileNum_IsEOF(fn))

        Dim b(0) As Byte
        ' With both arguments -1, the read starts at the current position and takes b's length of
        ' 1, which reads "E" and reaches EOF.
        modFileAPI.FileNum_Binary_GetBytes(fn, -1, -1, b)
        Assert.Equal(AscW("E"), CInt(b(0)))
        Assert.True(modFileAPI.FileNum_IsEOF(fn))

        modFileAPI.FileNum_SetCurrentOffset(fn, 1)
        modFileAPI.FileNum_Binary_PutByte(fn, -1, &H5A)
        ' FileNum_SetCurrentOffset counts from 1 while FileAPI_SetFileOffset counts from 0, so
        ' both point at the first byte; the &H5A written before this has replaced "A".
        modFileAPI.FileAPI_SetFileOffset(fn, 0)
        ' Asking for 2 bytes gives a 2-element array, although b had only one element before the
        ' call.
        modFileAPI.FileNum_Binary_GetBytes(fn, -1, 2, b)
        Assert.Equal(New Byte() {&H5A, AscW("B")}, b)
        modFileAPI.FileNum_Close(fn)
    End Sub

    <Fact>
    Public Sub ReadingPastTheEnd_GivesZeros_AndEOF()
        Dim fn As Integer = OpenNew()
        modFileAPI.FileNum_Binary_PutString(fn, 1, "XYZ")
        Dim b() As Byte = Nothing
        ' Reading 5 bytes from offset 2 of a 3-byte file returns "Y", "Z" and three zero bytes,
        ' and sets EOF.
        modFileAPI.FileNum_Binary_GetBytes(fn, 2, 5, b)
        Assert.Equal(New Byte() {AscW("Y"), AscW("Z"), 0, 0, 0}, b)
        Assert.True(modFileAPI.FileNum_IsEOF(fn))
        ' A length of -1 keeps b's length of 5, and every byte beyond the end comes back as 0.
        modFileAPI.FileNum_Binary_GetBytes(fn, 100, -1, b)
        Assert.Equal(New Byte() {0, 0, 0, 0, 0}, b)
        modFileAPI.FileNum_Close(fn)
    End Sub

    <Fact>
    Public Sub EmptyFile_IsAtEOF()
        Dim fn As Integer = OpenNew()
        modFileAPI.FileNum_Close(fn)
        Assert.True(modFileAPI.FileNum_OpenBINARY_ReadOnly(tmpName, fn, 100000))
        Assert.True(modFileAPI.FileNum_IsEOF(fn))
        modFileAPI.FileNum_Close(fn)
    End Sub

    <Fact>
    Public Sub EveryByteValue_RoundTripsThroughChrAndAsc()
        Dim fn As Integer = OpenNew()
        Dim s As String = ""
        For i As Integer = 0 To 255
            s = s & Chr(i)
        Next
        modFileAPI.FileNum_Binary_PutString(fn, 1, s)
        Dim b() As Byte = Nothing
        modFileAPI.FileNum_Binary_GetBytes(fn, 1, 256, b)
        For i As Integer = 0 To 255
            Assert.Equal(i, CInt(b(i)))
        Next
        Dim back As String = Nothing
        modFileAPI.FileNum_Binary_GetString(fn, 1, 256, back)
        Assert.Equal(s, back)
        ' A length of 300 reaches past the 256-byte array, yet the result is exactly the 256
        ' characters.
        Assert.Equal(s, modFileAPI.ArrayB_GetString(b, 0, 300))
        modFileAPI.FileNum_Close(fn)
    End Sub

    <Fact>
    Public Sub CloseTwice_AndNotOpenNumbers_DoNotFail()
        Dim fn As Integer = OpenNew()
        modFileAPI.FileNum_Close(fn)
        modFileAPI.FileNum_Close(fn)
        modFileAPI.FileNum_Close(0)
        modFileAPI.FileNum_Close(-1)
        ' Once the number is closed it is no longer valid, so later use raises modFileAPIException
        ' rather than returning a size.
        Assert.Throws(Of modFileAPIException)(Sub() modFileAPI.FileNum_GetFileSize(fn))
    End Sub

    <Fact>
    Public Sub OpenMissingFile_Raises_AndLeavesNumber0()
        Dim fn As Integer = 7
        Assert.Throws(Of modFileAPIException)(Sub() modFileAPI.FileNum_OpenBINARY_ReadOnly(tmpName & ".none", fn))
        ' The number is reset to 0 even though the open raised an exception, so a caller never
        ' holds a stale number.
        Assert.Equal(0, fn)
    End Sub

    <Fact>
    Public Sub OutputEmptiesTheFile_BinaryKeepsIt()
        Dim fn As Integer = OpenNew()
        modFileAPI.FileNum_Binary_PutString(fn, 1, "old content")
        modFileAPI.FileNum_Close(fn)
        Assert.True(modFileAPI.FileNum_OpenBINARY(tmpName, fn))
        ' The BINARY mode keeps the 11 bytes of "old content", while OpenNew, which uses the
        ' OUTPUT mode, truncates the file to 0 bytes.
        Assert.Equal(11L, modFileAPI.FileNum_GetFileSize(fn))
        modFileAPI.FileNum_Close(fn)
        fn = OpenNew()
        Assert.Equal(0L, modFileAPI.FileNum_GetFileSize(fn))
        modFileAPI.FileNum_Close(fn)
    End Sub

    <Fact>
    Public Sub Lines_EndAtCRLF_LF_OrCR()
        File.WriteAllBytes(tmpName, New Byte() {AscW("a"), 13, 10, AscW("b"), 10, AscW("c"), 13, AscW("d")})
        Dim fn As Integer
        modFileAPI.FileNum_OpenINPUT(tmpName, fn)
        Dim lines As New List(Of String)
        Dim s As String = ""
        ' CRLF counts as a single line break, so no empty line appears, and the final "d" with no
        ' terminator is still returned before EOF.
        Do Until modFileAPI.FileNum_IsEOF(fn)
            modFileAPI.FileNum_Input_GetLineString(fn, -1, s, -1)
            lines.Add(s)
        Loop
        modFileAPI.FileNum_Close(fn)
        Assert.Equal(New String() {"a", "b", "c", "d"}, lines.ToArray())
    End Sub

End Class
