Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' File routines in the style of VB6 Open/Get/Put. A file number is an Integer from 1 up; 0 and -1
''' mean "not open". Offsets are Long and count from 1 (FileAPI_SetFileOffset counts from 0), and an
''' offset of -1 means the current position. Every read or write moves the current position past
''' what it touched, and reading past the end gives zeros instead of an error. Strings hold one byte
''' a character, mapped as Chr and Asc map them (code page 1252).
''' </summary>
Module modFileAPI

    ''' <summary>
    ''' The open files; file number n is entry n - 1, and Nothing marks a free number.
    ''' </summary>
    Private FileAPI_Streams As New List(Of Stream)

    ''' <summary>
    ''' Chr and Asc use code page 1252, so a string that went through Chr writes back to the same bytes.
    ''' </summary>
    Private ReadOnly FileAPI_Encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

#Region "File numbers"

    ''' <summary>
    ''' Opens for reading and writing; a missing file is created, an existing one is kept.
    ''' </summary>
    Public Function FileNum_OpenBINARY(ByVal fileName As String, ByRef fileNum As Integer, Optional ByVal bufferSize As Integer = 4096) As Boolean
        Return FileAPI_Open(fileName, fileNum, FileMode.OpenOrCreate, FileAccess.ReadWrite, bufferSize)
    End Function

    Public Function FileNum_OpenBINARY_ReadOnly(ByVal fileName As String, ByRef fileNum As Integer, Optional ByVal bufferSize As Integer = 4096) As Boolean
        Return FileAPI_Open(fileName, fileNum, FileMode.Open, FileAccess.Read, bufferSize)
    End Function

    ''' <summary>
    ''' Creates the file, or empties an existing one, and opens it for writing.
    ''' </summary>
    Public Function FileNum_OpenOUTPUT(ByVal fileName As String, ByRef fileNum As Integer) As Boolean
        Return FileAPI_Open(fileName, fileNum, FileMode.Create, FileAccess.ReadWrite, 4096)
    End Function

    ''' <summary>
    ''' Opens an existing file for reading lines (FileNum_Input_GetLineString).
    ''' </summary>
    Public Function FileNum_OpenINPUT(ByVal fileName As String, ByRef fileNum As Integer) As Boolean
        Return FileAPI_Open(fileName, fileNum, FileMode.Open, FileAccess.Read, 4096)
    End Function

    ''' <summary>
    ''' Gives the lowest free number to the opened file. A file that cannot be opened sets fileNum to 0
    ''' and raises a modFileAPIException.
    ''' </summary>
    Private Function FileAPI_Open(ByVal fileName As String, ByRef fileNum As Integer, ByVal fMode As FileMode, ByVal fAccess As FileAccess, ByVal bufferSize As Integer) As Boolean
        Dim fs As FileStream
        fileNum = 0
        Try
            fs = New FileStream(fileName, fMode, fAccess, FileShare.ReadWrite, Math.Max(bufferSize, 1))
        Catch ex As Exception
            Throw New modFileAPIException("Cannot open file '" & fileName & "': " & ex.Message, ex)
        End Try
        fileNum = FileAPI_AddStream(fs)
        Return True
    End Function

    Private Function FileAPI_AddStream(ByVal fs As Stream) As Integer
        SyncLock FileAPI_Streams
            Dim i As Integer = FileAPI_Streams.IndexOf(Nothing)
            If i = -1 Then
                FileAPI_Streams.Add(fs)
                Return FileAPI_Streams.Count
            End If
            FileAPI_Streams(i) = fs
            Return i + 1
        End SyncLock
    End Function

    ''' <summary>
    ''' Closes the file. 0, -1 and a number that is already closed are passed over.
    ''' </summary>
    Public Sub FileNum_Close(ByVal fileNum As Integer)
        Dim fs As Stream
        SyncLock FileAPI_Streams
            If fileNum < 1 Or fileNum > FileAPI_Streams.Count Then Exit Sub
            fs = FileAPI_Streams(fileNum - 1)
            FileAPI_Streams(fileNum - 1) = Nothing
        End SyncLock
        If fs IsNot Nothing Then fs.Dispose()
    End Sub

    Private Function FileAPI_GetStream(ByVal fileNum As Integer) As Stream
        Dim fs As Stream = Nothing
        SyncLock FileAPI_Streams
            If fileNum >= 1 And fileNum <= FileAPI_Streams.Count Then fs = FileAPI_Streams(fileNum - 1)
        End SyncLock
        If fs Is Nothing Then Throw New modFileAPIException("Bad file number " & fileNum & ".")
        Return fs
    End Function

    ''' <summary>
    ''' Moves to a 1-based offset; -1 keeps the current position.
    ''' </summary>
    Private Function FileAPI_Seek(ByVal fileNum As Integer, ByVal fileOffset As Long) As Stream
        Dim fs As Stream = FileAPI_GetStream(fileNum)
        If fileOffset <> -1 Then fs.Position = fileOffset - 1
        Return fs
    End Function

    Public Function FileNum_GetFileSize(ByVal fileNum As Integer) As Long
        Return FileAPI_GetStream(fileNum).Length
    End Function

    ''' <summary>
    ''' Sets the current position; 1 is the first byte, FileNum_GetFileSize + 1 appends.
    ''' </summary>
    Public Sub FileNum_SetCurrentOffset(ByVal fileNum As Integer, ByVal fileOffset As Long)
        FileAPI_Seek(fileNum, fileOffset)
    End Sub

    ''' <summary>
    ''' Sets the current position counted from 0.
    ''' </summary>
    Public Sub FileAPI_SetFileOffset(ByVal fileNum As Integer, ByVal fileOffset0 As Long)
        FileAPI_GetStream(fileNum).Position = fileOffset0
    End Sub

    ''' <summary>
    ''' True once the current position is at or past the end; an empty file is at its end at once.
    ''' </summary>
    Public Function FileNum_IsEOF(ByVal fileNum As Integer) As Boolean
        Dim fs As Stream = FileAPI_GetStream(fileNum)
        Return fs.Position >= fs.Length
    End Function

    ''' <summary>
    ''' Reads numBytes bytes into retBytes, which is sized to numBytes; numBytes -1 fills the array the
    ''' caller sized. Bytes past the end of the file read as 0.
    ''' </summary>
    Public Sub FileNum_Binary_GetBytes(ByVal fileNum As Integer, ByVal fileOffset As Long, ByVal numBytes As Long, ByRef retBytes() As Byte)
        Dim fs As Stream = FileAPI_Seek(fileNum, fileOffset)
        Dim got As Integer = 0, n As Integer
        If numBytes = -1 Then
            If retBytes Is Nothing Then Exit Sub
            numBytes = retBytes.Length
        ElseIf retBytes Is Nothing OrElse retBytes.Length <> numBytes Then
            ReDim retBytes(CInt(numBytes) - 1)
        End If
        Do While got < numBytes
            n = fs.Read(retBytes, got, CInt(numBytes) - got)
            If n <= 0 Then Exit Do
            got = got + n
        Loop
        If got < numBytes Then
            Array.Clear(retBytes, got, CInt(numBytes) - got)
            fs.Position = fs.Position + (numBytes - got)
        End If
    End Sub

    ''' <summary>
    ''' Reads numChars bytes as a string; numChars -1 reads as many as retString holds.
    ''' </summary>
    Public Sub FileNum_Binary_GetString(ByVal fileNum As Integer, ByVal fileOffset As Long, ByVal numChars As Long, ByRef retString As String)
        If numChars = -1 Then numChars = Len(retString)
        Dim buf(CInt(numChars) - 1) As Byte
        FileNum_Binary_GetBytes(fileNum, fileOffset, -1, buf)
        retString = FileAPI_Encoding.GetString(buf)
    End Sub

    Public Sub FileNum_Binary_PutBytes(ByVal fileNum As Integer, ByVal fileOffset As Long, ByRef putBytes() As Byte)
        Dim fs As Stream = FileAPI_Seek(fileNum, fileOffset)
        If putBytes IsNot Nothing Then fs.Write(putBytes, 0, putBytes.Length)
    End Sub

    Public Sub FileNum_Binary_PutString(ByVal fileNum As Integer, ByVal fileOffset As Long, ByVal putString As String)
        Dim buf() As Byte = FileAPI_Encoding.GetBytes(putString & "")
        FileNum_Binary_PutBytes(fileNum, fileOffset, buf)
    End Sub

    Public Sub FileNum_Binary_PutByte(ByVal fileNum As Integer, ByVal fileOffset As Long, ByVal putByte As Byte)
        FileAPI_Seek(fileNum, fileOffset).WriteByte(putByte)
    End Sub

    ''' <summary>
    ''' Reads up to the next CR, LF or CR LF, which is passed over and not returned; maxChars above 0
    ''' stops the line after that many characters.
    ''' </summary>
    Public Sub FileNum_Input_GetLineString(ByVal fileNum As Integer, ByVal fileOffset As Long, ByRef retString As String, Optional ByVal maxChars As Integer = -1)
        Dim fs As Stream = FileAPI_Seek(fileNum, fileOffset)
        Dim lineBytes As New MemoryStream
        Dim b As Integer
        Do
            If maxChars > 0 And lineBytes.Length >= maxChars Then Exit Do
            b = fs.ReadByte()
            If b = -1 Or b = 10 Then Exit Do
            If b = 13 Then
                If fs.ReadByte() <> 10 Then fs.Position = fs.Position - 1
                Exit Do
            End If
            lineBytes.WriteByte(CByte(b))
        Loop
        retString = FileAPI_Encoding.GetString(lineBytes.ToArray())
    End Sub

#End Region

#Region "Files and folders"

    Public Function FileAPI_FileExists(ByVal fileName As String) As Boolean
        Return File.Exists(fileName)
    End Function

    ''' <summary>
    ''' True when the file was there and is now gone.
    ''' </summary>
    Public Function File_Delete(ByVal fileName As String) As Boolean
        If Not File.Exists(fileName) Then Return False
        Try
            File.Delete(fileName)
        Catch
            Return False
        End Try
        Return Not File.Exists(fileName)
    End Function

    ''' <summary>
    ''' As the Windows CopyFile: with failIfExists False an existing target is overwritten.
    ''' </summary>
    Public Function File_CopyFile(ByVal srcFileName As String, ByVal dstFileName As String, ByVal failIfExists As Boolean) As Boolean
        Try
            File.Copy(srcFileName, dstFileName, Not failIfExists)
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' With replaceExisting True an existing target is overwritten.
    ''' </summary>
    Public Function File_MoveFile(ByVal srcFileName As String, ByVal dstFileName As String, ByVal replaceExisting As Boolean) As Boolean
        Try
            If replaceExisting And File.Exists(dstFileName) Then File.Delete(dstFileName)
            File.Move(srcFileName, dstFileName)
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The date the file was last written, as m/d/yyyy.
    ''' </summary>
    Public Function File_GetDateModified(ByVal fileName As String) As String
        Return File.GetLastWriteTime(fileName).ToString("M/d/yyyy", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The time the file was last written, as h:mm:ss AM/PM.
    ''' </summary>
    Public Function File_GetTimeModified(ByVal fileName As String) As String
        Return File.GetLastWriteTime(fileName).ToString("h:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The full, long name of an existing file; any other name comes back as given.
    ''' </summary>
    Public Function File_GetLongFileName(ByVal fileName As String) As String
        If Not File.Exists(fileName) Then Return fileName
        Return New FileInfo(fileName).FullName
    End Function

    ''' <summary>
    ''' The name (without folder) of the first file in dirPath that fits the pattern, or "".
    ''' </summary>
    Public Function Dir_FindFirstFile(ByVal dirPath As String, ByVal filePattern As String) As String
        If Not Directory.Exists(dirPath) Then Return ""
        Dim found() As String = Directory.GetFiles(dirPath, filePattern)
        If found.Length = 0 Then Return ""
        Return Path.GetFileName(found(0))
    End Function

    Public Function Dir_Make(ByVal dirPath As String) As Boolean
        Try
            Directory.CreateDirectory(dirPath)
        Catch
            Return False
        End Try
        Return Directory.Exists(dirPath)
    End Function

    ''' <summary>
    ''' Fills retSubDirs with every folder below dirPath, relative to it, and returns their count.
    ''' </summary>
    Public Function Dir_GetSubDirArray(ByVal dirPath As String, ByRef retSubDirs() As String) As Integer
        If Not Directory.Exists(dirPath) Then Return 0
        Dim basePath As String = New DirectoryInfo(dirPath).FullName.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim subDirs() As String = Directory.GetDirectories(basePath, "*", SearchOption.AllDirectories)
        If subDirs.Length = 0 Then Return 0
        ReDim retSubDirs(subDirs.Length - 1)
        For i As Integer = 0 To subDirs.Length - 1
            retSubDirs(i) = subDirs(i).Substring(basePath.Length)
        Next
        Return subDirs.Length
    End Function

    ''' <summary>
    ''' A new, unused file name in the temp folder; the file is not created.
    ''' </summary>
    Public Function TempFile_GetTempFile() As String
        Return Path.Combine(Path.GetTempPath(), "AFP" & Path.GetFileNameWithoutExtension(Path.GetRandomFileName()))
    End Function

#End Region

#Region "Arrays"

    ''' <summary>
    ''' Up to strLength bytes from the 0-based strStartPos, one character a byte; fewer when the array
    ''' ends first.
    ''' </summary>
    Public Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal strStartPos As Integer, ByVal strLength As Integer) As String
        If byteArray Is Nothing Or strLength < 1 Or strStartPos < 0 Then Return ""
        If strStartPos + strLength > byteArray.Length Then strLength = byteArray.Length - strStartPos
        If strLength < 1 Then Return ""
        Return FileAPI_Encoding.GetString(byteArray, strStartPos, strLength)
    End Function

    ''' <summary>
    ''' One byte a character, as ArrayB_FromString; an empty builder gives a one-byte array and count 0.
    ''' </summary>
    Public Sub ArrayB_FromStringBuilder(ByVal inpString As System.Text.StringBuilder, ByRef retByteArray() As Byte, ByRef retNumBytes As Integer)
        retNumBytes = inpString.Length
        If retNumBytes = 0 Then
            ReDim retByteArray(0)
        Else
            retByteArray = FileAPI_Encoding.GetBytes(inpString.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Drops the padding at the end of each row of strideBytes bytes, so rows follow each other
    ''' with (imgWidth * bitsPerPixel + 7) \ 8 bytes each. A last row without padding is kept whole.
    ''' </summary>
    Public Sub ArrayB_RemoveImageRowPadding(ByRef imgBytes() As Byte, ByVal bitsPerPixel As Integer, ByVal imgWidth As Integer, ByVal strideBytes As Integer)
        Dim rowBytes As Integer = (imgWidth * bitsPerPixel + 7) \ 8
        If rowBytes >= strideBytes Or imgBytes Is Nothing Then Exit Sub
        Dim rows As Integer = (imgBytes.Length + strideBytes - rowBytes) \ strideBytes
        For r As Integer = 1 To rows - 1
            Array.Copy(imgBytes, r * strideBytes, imgBytes, r * rowBytes, rowBytes)
        Next
        ReDim Preserve imgBytes(rows * rowBytes - 1)
    End Sub

    ''' <summary>
    ''' Makes an image of a whole image file (TIFF, JPEG, PNG, ...) held in the array. The stream
    ''' stays open, as the image reads from it for as long as it lives.
    ''' </summary>
    Public Sub ArrayB_to_Image(ByRef imgBytes() As Byte, ByRef retImage As Image)
        retImage = Image.FromStream(New MemoryStream(imgBytes))
    End Sub

    ''' <summary>
    ''' Binary search of the first strArrayItemCount items of a sorted array: the position of the
    ''' item, or the position where it would be inserted (0 for an empty array).
    ''' </summary>
    Public Function ArraySsorted_FindItemPos(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal strToFindPos As String) As Integer
        'binary search array
        Dim arrayStart As Integer, arrayEnd As Integer, idx As Integer
        Dim gtn As Integer, highpos As Integer, lowpos As Integer


        'validate bounds
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(strArray, 1) : arrayEnd = UBound(strArray, 1)
        On Error GoTo 0

        'if array highest bound < lowest bound allowed, exit with 0
        If arrayEnd < arrayStart Then
            ArraySsorted_FindItemPos = 0 : Exit Function
        End If

        If strArrayItemCount < 1 Then
            ArraySsorted_FindItemPos = 0 : Exit Function
        End If

        lowpos = arrayStart : highpos = strArrayItemCount - 1 + arrayStart
        Do
            idx = Fix((highpos + lowpos) / 2)
            gtn = StrComp(strToFindPos, strArray(idx), CompareMethod.Binary)
            If gtn = 1 Then
                lowpos = idx + 1
                If lowpos > highpos Then
                    idx = lowpos
                    Exit Do
                End If
            ElseIf gtn = -1 Then
                highpos = idx
                If highpos = lowpos Then Exit Do
            ElseIf gtn = 0 Then
                Exit Do
            End If
        Loop
        ArraySsorted_FindItemPos = idx
    End Function

#End Region

End Module
