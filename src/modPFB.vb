Option Strict Off
Option Explicit On

Module modPFB

    '/// This module provides support for reading and using Adobe PostScript
    'Type 1 font data (.PFB + .PFM data files).

    '----------------------------------------------------------------------
    '============================== Win32 API ==============================
    '----------------------------------------------------------------------

    '// Constants for AddFontResourceEx()

    Private Const FR_PRIVATE As Integer = &H10		' Font visible only to this process
    Private Const FR_NOT_ENUM As Integer = &H20		' Font isn't enumerated

    '// Declarations for SendMessageTimeout()

    Private Const HWND_BROADCAST As Integer = -1        ' Broadcast to all top-level windows. 
    Private Const WM_FONTCHANGE As Integer = &H1D       ' Windows message to signal a font change.

    Private Const SMTO_NORMAL As Integer = 0
    Private Const SMTO_BLOCK As Integer = 1
    Private Const SMTO_ABORTIFHUNG As Integer = 2


    '  -------------------------------------------------------------------
    '  ----------------------- DLL Procedure List ------------------------
    '  -------------------------------------------------------------------

    Private Declare Function AddFontResourceEx Lib "gdi32" Alias "AddFontResourceExA" ( _
                        ByVal lpFileName As String, ByVal dwFl As Integer, ByVal pdv As Integer) As Integer
    Private Declare Function AddFontResource Lib "gdi32" Alias "AddFontResourceA" ( _
                        ByVal lpFileName As String) As Integer
    Private Declare Function RemoveFontResourceEx Lib "gdi32" Alias "RemoveFontResourceExA" ( _
                        ByVal lpFileName As String, ByVal dwFl As Integer, ByVal pdv As Integer) As Integer

    Private Declare Function SendMessage_Long Lib "user32" Alias "SendMessageA" ( _
                        ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, _
                        ByRef lParam As IntPtr) As IntPtr
    Private Declare Function PostMessage_Long Lib "user32" Alias "PostMessageA" ( _
                        ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, _
                        ByVal lParam As IntPtr) As IntPtr


    '------------------------------------------------------------------------------
    '=========================== PFM File Processing ============================
    '------------------------------------------------------------------------------

    '// Get info from a PFM informational stream
    '// =====================================

    Private Sub PFA_4BytesFromLONG(ByRef longVar As Integer, ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte)

        '// Purpose: Convert a 4-byte Long value to 4 separate bytes
        '//  (low byte first in memory)

        Dim ByteArr(0 To 3) As Byte

        ' BitConverter.GetBytes returns bytes in host order. On a little-endian host, element 0 is
        ' the least significant byte, which is why it goes to ByteLow. Callers pass only the bytes
        ' they want as array elements. A literal 0 or Nothing passed to one of these ByRef Byte
        ' parameters binds to a temporary, so that byte is simply dropped. Example: 667
        ' (0x0000029B) sets ByteLow to 0x9B and ByteMidL to 0x02.
        ByteArr = BitConverter.GetBytes(longVar)
        ByteLow = ByteArr(0)
        ByteMidL = ByteArr(1)
        ByteMidH = ByteArr(2)
        ByteHigh = ByteArr(3)

    End Sub

    ''' <summary>
    ''' Everything from extentTableOffset up to pfmFileLen is read as the width table, so the extent
    ''' table is assumed to be the last section, which is how PFM_BuildStream writes it. The entry
    ''' count is (pfmFileLen - extentTableOffset + 1) \ 2. For a 682-byte file with the table at
    ''' 234, that is 449 \ 2 = 224 entries, one per code from the first character to the last.
    ''' </summary>
    Public Sub PFMfile_GetInfo_ExtentTable(ByVal pfmStream As System.IO.Stream, ByVal pfmFileLen As Integer, ByVal extentTableOffset As Integer, _
                                           ByRef tblWidths() As Integer)

        '// Purpose:
        '//====================
        '//____ Character Width Table from PFM File ( Extent Table ) ________
        '//  Each Entry of the widths table is a 2-byte integer so the
        '//  Number_of_elements in table = (pfmLastChar - pfmFirstChar + 1)
        '//
        '//  PFM File OFFSET = 118
        '//  LENGTH = 2 bytes * (pfmLastChar - pfmFirstChar + 1)
        '//____________________________________________________________________
        '// Inputs: 1) pfmStream   - Stream - Opened Stream containing the PFM file informatiom
        '//         2) pfmFileLen  - Integer - Total length (bytes) of the PFM info. (Header + Extensions + Text Metrics + Driver info + Extent table)
        '//         3) extentTableOffset - Integer - Offset (bytes) of the Extent Table

        Dim streamLength As Integer = ((pfmFileLen - extentTableOffset) + 1) \ 2
        ' The buffer always holds an even number of bytes, two per entry. If Stream.Read returns
        ' fewer bytes than asked for, the unread tail stays zero, and those entries come back as
        ' width 0 rather than raising an error.
        Dim streamBytes((streamLength * 2) - 1) As Byte
        Dim wps_StreamPos As Long
        Dim wps_ByteArrayPos As Long
        Dim bytesTransfered As Integer
        Dim tblIndex As Integer

        wps_StreamPos = -1
        wps_ByteArrayPos = 0
        wps_StreamPos = extentTableOffset
        ' Each reader in this group seeks to an absolute offset before reading. On a seekable
        ' stream they can therefore be called in any order, and none depends on where a previous
        ' call left Position.
        pfmStream.Position = wps_StreamPos
        bytesTransfered = pfmStream.Read(streamBytes, 0, streamBytes.Length)

        ' The caller's array is replaced by a new one sized to the entry count. Whatever array was
        ' passed in is discarded, so the caller does not need to presize it.
        ReDim tblWidths(0 To streamLength - 1)

        For tblIndex = 0 To streamLength - 1

            ' Entry k is bytes 2k (low) and 2k+1 (high), combined little-endian and decoded with a
            ' 16-bit sign. Bytes 9B 02 give 0x029B = 667. Any raw value above 32767 comes back
            ' negative.
            tblWidths(tblIndex) = CInt(PFA_4BytesToLONG(0, 0, streamBytes((tblIndex * 2) + 1), _
                            streamBytes(tblIndex * 2), _
                            16, False))

        Next tblIndex

    End Sub

    ''' <summary>
    ''' The 52-byte block is split into 26 consecutive little-endian 16-bit words, in the order of
    ''' the ByRef parameters. The slant, the offsets and the lowercase ascent/descent use a 16-bit
    ''' sign width, so 0xFE0C reads back as -500. Sizes, widths, scales and counts are read
    ''' unsigned, from 0 to 65535.
    ''' </summary>
    Public Sub PFMfile_GetInfo_ExtendedTextMetrics(ByVal pfmStream As System.IO.Stream, _
                                           ByRef pfmEtmSize As Integer, ByRef pfmPtSizeX20 As Integer, ByRef pfmOrientation As Integer, ByRef pfmMasterHeight As Integer, _
                                           ByRef pfmMinScale As Integer, ByRef pfmMaxScale As Integer, ByRef pfmMasterUnits As Integer, ByRef pfmCapHeight As Integer, _
                                           ByRef pfmXheight As Integer, ByRef pfmLowcaseAscent As Integer, ByRef pfmLowcaseDescent As Integer, ByRef pfmSlant As Integer, _
                                           ByRef pfmSuperScript As Integer, ByRef pfmSubScript As Integer, ByRef pfmSuperScriptSize As Integer, ByRef pfmSubScriptSize As Integer, _
                                           ByRef pfmUnderlineOffset As Integer, ByRef pfmUnderlineWidth As Integer, _
                                           ByRef pfmDoubleUpperUnderlineOffset As Integer, ByRef pfmDoubleLowerUnderlineOffset As Integer, _
                                           ByRef pfmDoubleUpperUnderlineWidth As Integer, ByRef pfmDoubleLowerUnderlineWidth As Integer, _
                                           ByRef pfmStrikeOutOffset As Integer, ByRef pfmStrikeOutWidth As Integer, _
                                           ByRef pfmKernPairs As Integer, ByRef pfmKernTracks As Integer)

        '// Purpose:
        '//====================
        '//____ Get Extended Text Metrics from PFM File _____________________
        '//  The structure of the extended text metrics section in a PFM file matches
        '//  The Win32 EXTTEXTMETRIC structure exactly.
        '//
        '//  PFM File OFFSET = 147
        '//  LENGTH (total)  = 52 bytes
        '//____________________________________________________________________
        '// Inputs: 1) pfmStream   - Stream - Opened Stream containing the PFM file informatiom

        Const streamLength As Integer = 52

        Dim streamBytes(streamLength - 1) As Byte
        Dim wps_StreamPos As Long
        Dim wps_ByteArrayPos As Long
        Dim bytesTransfered As Integer

        wps_StreamPos = -1
        wps_ByteArrayPos = 0
        ' The offset 147 is fixed here and is not taken from the ExtMetricsOffset field that
        ' PFMfile_GetInfo_Extension returns. It equals the 117-byte header plus the 30-byte
        ' extension, which is where PFM_BuildStream places this block and the value
        ' PFM_BuildExtensionBytes records.
        wps_StreamPos = &H93
        pfmStream.Position = wps_StreamPos
        bytesTransfered = pfmStream.Read(streamBytes, 0, streamBytes.Length)

        ' Each call passes 0 for the two top bytes, so the unsigned value is limited to 0..65535
        ' before any sign adjustment. The odd index is always the high byte.
        pfmEtmSize = PFA_4BytesToLONG(0, 0, streamBytes(1), streamBytes(0), 0, False)
        pfmPtSizeX20 = PFA_4BytesToLONG(0, 0, streamBytes(3), streamBytes(2), 0, False)
        pfmOrientation = PFA_4BytesToLONG(0, 0, streamBytes(5), streamBytes(4), 0, False)
        pfmMasterHeight = PFA_4BytesToLONG(0, 0, streamBytes(7), streamBytes(6), 0, False)
        pfmMinScale = PFA_4BytesToLONG(0, 0, streamBytes(9), streamBytes(8), 0, False)
        pfmMaxScale = PFA_4BytesToLONG(0, 0, streamBytes(11), streamBytes(10), 0, False)
        pfmMasterUnits = PFA_4BytesToLONG(0, 0, streamBytes(13), streamBytes(12), 0, False)
        pfmCapHeight = PFA_4BytesToLONG(0, 0, streamBytes(15), streamBytes(14), 0, False)
        pfmXheight = PFA_4BytesToLONG(0, 0, streamBytes(17), streamBytes(16), 0, False)
        pfmLowcaseAscent = PFA_4BytesToLONG(0, 0, streamBytes(19), streamBytes(18), 16, False)
        pfmLowcaseDescent = PFA_4BytesToLONG(0, 0, streamBytes(21), streamBytes(20), 16, False)
        pfmSlant = PFA_4BytesToLONG(0, 0, streamBytes(23), streamBytes(22), 16, False)
        ' Example of the signed decode: PFM_BuildExtendedTextMetricsBytes stores -500 as bytes 0C
        ' FE. Here that becomes 0xFE0C = 65036, which exceeds 32767, so the result is 65036 -
        ' 65536 = -500.
        pfmSuperScript = PFA_4BytesToLONG(0, 0, streamBytes(25), streamBytes(24), 16, False)
        pfmSubScript = PFA_4BytesToLONG(0, 0, streamBytes(27), streamBytes(26), 16, False)
        pfmSuperScriptSize = PFA_4BytesToLONG(0, 0, streamBytes(29), streamBytes(28), 0, False)
        pfmSubScriptSize = PFA_4BytesToLONG(0, 0, streamBytes(31), streamBytes(30), 0, False)
        pfmUnderlineOffset = PFA_4BytesToLONG(0, 0, streamBytes(33), streamBytes(32), 16, False)
        pfmUnderlineWidth = PFA_4BytesToLONG(0, 0, streamBytes(35), streamBytes(34), 0, False)
        pfmDoubleUpperUnderlineOffset = PFA_4BytesToLONG(0, 0, streamBytes(37), streamBytes(36), 16, False)
        pfmDoubleLowerUnderlineOffset = PFA_4BytesToLONG(0, 0, streamBytes(39), streamBytes(38), 16, False)
        pfmDoubleUpperUnderlineWidth = PFA_4BytesToLONG(0, 0, streamBytes(41), streamBytes(40), 0, False)
        pfmDoubleLowerUnderlineWidth = PFA_4BytesToLONG(0, 0, streamBytes(43), streamBytes(42), 0, False)
        pfmStrikeOutOffset = PFA_4BytesToLONG(0, 0, streamBytes(45), streamBytes(44), 16, False)
        pfmStrikeOutWidth = PFA_4BytesToLONG(0, 0, streamBytes(47), streamBytes(46), 0, False)
        pfmKernPairs = PFA_4BytesToLONG(0, 0, streamBytes(49), streamBytes(48), 0, False)
        pfmKernTracks = PFA_4BytesToLONG(0, 0, streamBytes(51), streamBytes(50), 0, False)

    End Sub

    ''' <summary>
    ''' The 30 bytes at offset 117 are a 2-byte size followed by seven 4-byte little-endian values,
    ''' at byte positions 2, 6, 10, 14, 18, 22 and 26. Only the extent-table offset read here feeds
    ''' another reader, PFMfile_GetInfo_ExtentTable; the other offsets are returned as read.
    ''' </summary>
    Public Sub PFMfile_GetInfo_Extension(ByVal pfmStream As System.IO.Stream, _
                                       ByRef pfmXtnSize As Integer, ByRef pfmExtMetricsOffset As Integer, _
                                       ByRef pfmExtentTableOffset As Integer, _
                                       ByRef pfmOriginTableOffset As Integer, _
                                       ByRef pfmPairKernTableOffset As Integer, _
                                       ByRef pfmTrackKernTableOffset As Integer, _
                                       ByRef pfmDriverInfoPSnameOffset As Integer, _
                                       ByRef pfmReserved As Integer)

        '// Purpose:
        '//====================
        '//____________ Extension - PFM Header Files _________________________
        '//  The PFM font metrics file includes header information that is
        '//  identical to the AFM font metrics file data, in addition to
        '//  several extensions that are not present in an AFM file.
        '//  The extended data includes the EXTTEXTMETRIC structure
        '//  and offsets within the PFM file that point to additional font information.
        '//  The offsets point to variable length tables that contain
        '//  information about character widths, vertical and horizontal kerning,
        '//  and Postscript font driver info.
        '//
        '//  PFM File OFFSET = 117
        '//  LENGTH (total)  = 30 bytes
        '//____________________________________________________________________
        '// Inputs: 1) pfmStream   - Stream - Opened Stream containing the PFM file informatiom

        Const streamLength As Integer = 30

        Dim streamBytes(streamLength - 1) As Byte
        Dim wps_StreamPos As Long
        Dim wps_ByteArrayPos As Long
        Dim bytesTransfered As Integer

        wps_StreamPos = -1
        wps_ByteArrayPos = 0
        wps_StreamPos = 117
        pfmStream.Position = wps_StreamPos
        bytesTransfered = pfmStream.Read(streamBytes, 0, streamBytes.Length)

        pfmXtnSize = PFA_4BytesToLONG(0, 0, streamBytes(1), streamBytes(0), 0, False)
        ' For the 4-byte fields the highest index is passed as ByteHigh, which makes them
        ' little-endian. Bytes 93 00 00 00 give 147, and bytes EA 00 00 00 give 234.
        pfmExtMetricsOffset = PFA_4BytesToLONG(streamBytes(5), streamBytes(4), streamBytes(3), streamBytes(2), 0, False)
        pfmExtentTableOffset = PFA_4BytesToLONG(streamBytes(9), streamBytes(8), streamBytes(7), streamBytes(6), 0, False)
        pfmOriginTableOffset = PFA_4BytesToLONG(streamBytes(13), streamBytes(12), streamBytes(11), streamBytes(10), 0, False)
        pfmPairKernTableOffset = PFA_4BytesToLONG(streamBytes(17), streamBytes(16), streamBytes(15), streamBytes(14), 0, False)
        pfmTrackKernTableOffset = PFA_4BytesToLONG(streamBytes(21), streamBytes(20), streamBytes(19), streamBytes(18), 0, False)
        pfmDriverInfoPSnameOffset = PFA_4BytesToLONG(streamBytes(25), streamBytes(24), streamBytes(23), streamBytes(22), 0, False)
        pfmReserved = PFA_4BytesToLONG(streamBytes(29), streamBytes(28), streamBytes(27), streamBytes(26), 0, False)

    End Sub

    ''' <summary>
    ''' The three strings are read one after another from the same buffer, and byt carries the index
    ''' just past each NUL into the next loop. The device type is searched only up to index 99; the
    ''' other two strings are searched up to index 999. A string with no terminator inside its limit
    ''' leaves byt unchanged, so the next string starts scanning from that same index.
    ''' </summary>
    Public Sub PFMfile_GetInfo_PSDriverInfo(ByVal pfmStream As System.IO.Stream, _
                                     ByRef drvDeviceType As String, ByRef drvWindowsName As String, ByRef drvPSname As String)

        '// Purpose:
        '//====================
        '//____ PS Driver Info & Device/Printer Name (WINDOWS) _______________
        '// Access these strings as characters after the structures.
        '//  PS Landscape driver is <pfmPSnameOffset> from start of PFM header.
        '//  First string is a null terminated string (100 bytes max) of the Device type.
        '//      For PostScriptQMS fonts the DeviceType string is "PostScript".
        '//  Then 2nd null terminate string (1000 bytes max) = printer name.
        '//      In Windows 3.1, for PS fonts printer name string is
        '//      left as ";;;" (tells driver to refer to Generic section
        '//      of WIN.INI to get the actual printer name).
        '//  Then 3rd null terminated string (1000 bytes max) that is
        '//      required by some printer drivers and Ghostscript.
        '//      For PostScriptQMS fonts this Postscript name is
        '//      The Postscript name w/o spaces for this font.
        '//
        '//  PFM File OFFSET = 199
        '//____________________________________________________________________
        '// Inputs: 1) pfmStream   - Stream - Opened Stream containing the PFM file informatiom

        '// Purpose: Extract the 3 Printer Driver Setting Strings from the PFM File

        Const MAX_DRV_WIN As Integer = 1001

        ' The buffer is 1001 bytes, indices 0..1000, which covers the 1000-byte scan limit used
        ' below.
        Dim streamBytes(MAX_DRV_WIN - 1) As Byte
        Dim byt As Integer
        Dim k As Integer
        Dim wps_StreamPos As Long
        Dim wps_ByteArrayPos As Long
        Dim wps_StreamLen As Long
        Dim wps_byteCount As Long
        Dim bytesTransfered As Integer

        wps_StreamLen = 1000
        wps_StreamPos = -1
        wps_ByteArrayPos = 0
        ' The offset 199 is fixed rather than taken from the header's device offset. It matches
        ' the position where PFM_BuildStream writes the driver info: header 117 + extension 30 +
        ' ETM 52.
        wps_StreamPos = 199
        pfmStream.Position = wps_StreamPos
        ' Near the end of a short stream, Read may fill only part of the buffer. The untouched
        ' bytes stay zero, and the loops below treat a zero byte as a terminator.
        bytesTransfered = pfmStream.Read(streamBytes, 0, streamBytes.Length)

        byt = 0
        drvDeviceType = ""
        ' Chr maps each byte through the current ANSI code page, so ASCII names come back
        ' unchanged. Each string is built by concatenation, one character per byte.
        For k = byt To 99
            If (streamBytes(k) = 0) Then
                byt = k + 1
                Exit For
            Else : drvDeviceType = drvDeviceType & Chr(streamBytes(k))
            End If
        Next k

        drvWindowsName = ""
        ' This loop starts from the index just past the device type's NUL. When that string was
        ' unterminated, it starts from wherever byt was left.
        For k = byt To wps_StreamLen - 1

            If (streamBytes(k) = 0) Then
                byt = k + 1
                Exit For
            Else : drvWindowsName = drvWindowsName & Chr(streamBytes(k))
            End If
        Next k

        drvPSname = ""
        ' This third loop picks up right after the second string's terminator, mirroring the order
        ' PFM_BuildPSDriverInfoBytes lays the strings out in.
        For k = byt To wps_StreamLen - 1

            If (streamBytes(k) = 0) Then
                byt = k + 1
                Exit For
            Else : drvPSname = drvPSname & Chr(streamBytes(k))
            End If
        Next k

    End Sub

    Public Sub PFMfile_GetInfo_Header(ByVal pfmStream As System.IO.Stream, _
                               ByRef pfmVersion As Integer, ByRef pfmFileSize As Integer, ByRef pfmCopyright As String, _
                               ByRef pfmType As Integer, ByRef pfmPoint As Integer, ByRef pfmResVert As Integer, ByRef pfmResHorz As Integer, _
                               ByRef pfmAscent As Integer, ByRef pfmIntLeading As Integer, ByRef pfmExtLeading As Integer, _
                               ByRef pfmItalic As Integer, ByRef pfmUnderline As Integer, ByRef pfmStrikeout As Integer, _
                               ByRef pfmWeight As Integer, ByRef pfmCharSet As Integer, ByRef pfmPixWidth As Integer, ByRef pfmPixHeight As Integer, _
                               ByRef pfmPitchAndFamily As Integer, ByRef pfmAvgWidth As Integer, ByRef pfmMaxWidth As Integer, _
                               ByRef pfmFirstChar As Integer, ByRef pfmLastChar As Integer, ByRef pfmDefaultChar As Integer, _
                               ByRef pfmBreakChar As Integer, ByRef pfmWidthBytes As Integer, ByRef pfmDeviceOffset As Integer, _
                               ByRef pfmFaceOffset As Integer, ByRef pfmBitsPointer As Integer, ByRef pfmBitsOffset As Integer)


        '// Purpose:
        '//====================
        '//____ PFM Header ___________________________________________________
        '// from the Windows 3.0 Resource Guide "Adobe Type Manager" Appendix G
        '//  PFM File OFFSET = 0
        '//  LENGTH (total)  = 117 bytes
        '//____________________________________________________________________
        '// Inputs: 1) pfmStream   - Stream - Opened Stream containing the PFM file informatiom

        Const streamLength As Integer = 117

        Dim streamBytes(streamLength - 1) As Byte
        Dim char1Offset As Integer
        Dim wps_StreamPos As Long
        Dim wps_ByteArrayPos As Long
        Dim wps_abc As Integer
        Dim bytesTransfered As Integer

        wps_StreamPos = -1
        wps_ByteArrayPos = 0
        wps_StreamPos = &H0         '// = 00
        pfmStream.Position = wps_StreamPos
        ' The header is read in one call from offset 0. Every field below is then taken from a
        ' fixed index in this 117-byte buffer, never from the stream directly.
        bytesTransfered = pfmStream.Read(streamBytes, 0, streamLength)

        pfmVersion = PFA_4BytesToLONG(0, 0, streamBytes(1), streamBytes(0), 0, False)
        ' Bytes 2..5 hold the total file length, little-endian. PFM_BuildStream stores fileLength
        ' here, and PFMfile_GetInfo later uses this value as the end of the extent table.
        pfmFileSize = PFA_4BytesToLONG(streamBytes(5), streamBytes(4), streamBytes(3), streamBytes(2), 0, False)

        pfmCopyright = ""
        For wps_abc = 1 To 60
            If (streamBytes((6 + wps_abc) - 1) = 0) Then
                Exit For
            Else : pfmCopyright = pfmCopyright & Chr(streamBytes((6 + wps_abc) - 1))
            End If
        Next wps_abc

        pfmType = PFA_4BytesToLONG(0, 0, streamBytes(67), streamBytes(66), 0, False)
        pfmPoint = PFA_4BytesToLONG(0, 0, streamBytes(69), streamBytes(68), 0, False)
        pfmResVert = PFA_4BytesToLONG(0, 0, streamBytes(71), streamBytes(70), 0, False)
        pfmResHorz = PFA_4BytesToLONG(0, 0, streamBytes(73), streamBytes(72), 0, False)
        ' Ascent and the two leading fields are the only header values decoded as signed 16-bit;
        ' the other 2-byte fields are read unsigned.
        pfmAscent = PFA_4BytesToLONG(0, 0, streamBytes(75), streamBytes(74), 16, False)
        pfmIntLeading = PFA_4BytesToLONG(0, 0, streamBytes(77), streamBytes(76), 16, False)
        pfmExtLeading = PFA_4BytesToLONG(0, 0, streamBytes(79), streamBytes(78), 16, False)
        ' The italic, underline and strikeout flags are single bytes, stored directly. The
        ' implicit Byte-to-Integer widening is allowed under Option Strict Off.
        pfmItalic = (streamBytes(80))
        pfmUnderline = (streamBytes(81))
        pfmStrikeout = (streamBytes(82))
        pfmWeight = PFA_4BytesToLONG(0, 0, streamBytes(84), streamBytes(83), 0, False)
        ' The character set, pitch/family and the four character codes below are single-byte
        ' fields. The other bytes are passed as 0, giving values 0..255.
        pfmCharSet = PFA_4BytesToLONG(0, 0, 0, streamBytes(85), 0, False)
        pfmPixWidth = PFA_4BytesToLONG(0, 0, streamBytes(87), streamBytes(86), 0, False)
        pfmPixHeight = PFA_4BytesToLONG(0, 0, streamBytes(89), streamBytes(88), 0, False)
        pfmPitchAndFamily = PFA_4BytesToLONG(0, 0, 0, streamBytes(90), 0, False)
        pfmAvgWidth = PFA_4BytesToLONG(0, 0, streamBytes(92), streamBytes(91), 0, False)
        pfmMaxWidth = PFA_4BytesToLONG(0, 0, streamBytes(94), streamBytes(93), 0, False)
        pfmFirstChar = PFA_4BytesToLONG(0, 0, 0, streamBytes(95), 0, False)
        pfmLastChar = PFA_4BytesToLONG(0, 0, 0, streamBytes(96), 0, False)
        pfmDefaultChar = PFA_4BytesToLONG(0, 0, 0, streamBytes(97), 0, False)
        pfmBreakChar = PFA_4BytesToLONG(0, 0, 0, streamBytes(98), 0, False)
        pfmWidthBytes = PFA_4BytesToLONG(0, 0, streamBytes(100), streamBytes(99), 0, False)
        ' The four trailing offsets are 4-byte little-endian values at indices 101, 105, 109 and
        ' 113, ending exactly at the last header byte, 116.
        pfmDeviceOffset = PFA_4BytesToLONG(streamBytes(104), streamBytes(103), streamBytes(102), streamBytes(101), 0, False)
        pfmFaceOffset = PFA_4BytesToLONG(streamBytes(108), streamBytes(107), streamBytes(106), streamBytes(105), 0, False)
        pfmBitsPointer = PFA_4BytesToLONG(streamBytes(112), streamBytes(111), streamBytes(110), streamBytes(109), 0, False)
        pfmBitsOffset = PFA_4BytesToLONG(streamBytes(116), streamBytes(115), streamBytes(114), streamBytes(113), 0, False)

    End Sub

    ''' <summary>
    ''' The five readers run in sequence on one seekable stream. The header must be read before the
    ''' extent table, because its file size bounds the table, and the extension must also come
    ''' first, because it supplies the table's offset. The ETM and driver-info readers use fixed
    ''' offsets and could run anywhere in the sequence.
    ''' </summary>
    Public Sub PFMfile_GetInfo(ByVal pfmStream As System.IO.Stream)
        Dim pfmVersion As Integer
        Dim pfmFileSize As Integer
        Dim pfmCopyright As String = ""
        Dim pfmType As Integer
        Dim pfmPoint As Integer
        Dim pfmResVert As Integer
        Dim pfmResHorz As Integer
        Dim pfmAscent As Integer
        Dim pfmIntLeading As Integer
        Dim pfmExtLeading As Integer
        Dim pfmItalic As Integer
        Dim pfmUnderline As Integer
        Dim pfmStrikeout As Integer
        Dim pfmWeight As Integer
        Dim pfmCharSet As Integer
        Dim pfmPixWidth As Integer
        Dim pfmPixHeight As Integer
        Dim pfmPitchAndFamily As Integer
        Dim pfmAvgWidth As Integer
        Dim pfmMaxWidth As Integer
        Dim pfmFirstChar As Integer
        Dim pfmLastChar As Integer
        Dim pfmDefaultChar As Integer
        Dim pfmBreakChar As Integer
        Dim pfmWidthBytes As Integer
        Dim pfmDeviceOffset As Integer
        Dim pfmFaceOffset As Integer
        Dim pfmBitsPointer As Integer
        Dim pfmBitsOffset As Integer
        Dim pfmXtnSize As Integer
        Dim pfmExtMetricsOffset As Integer
        Dim pfmExtentTableOffset As Integer
        Dim pfmOriginTableOffset As Integer
        Dim pfmPairKernTableOffset As Integer
        Dim pfmTrackKernTableOffset As Integer
        Dim pfmDriverInfoPSnameOffset As Integer
        Dim pfmReserved As Integer
        Dim pfmEtmSize As Integer
        Dim pfmPtSizeX20 As Integer
        Dim pfmOrientation As Integer
        Dim pfmMasterHeight As Integer
        Dim pfmMinScale As Integer
        Dim pfmMaxScale As Integer
        Dim pfmMasterUnits As Integer
        Dim pfmCapHeight As Integer
        Dim pfmXheight As Integer
        Dim pfmLowcaseAscent As Integer
        Dim pfmLowcaseDescent As Integer
        Dim pfmSlant As Integer
        Dim pfmSuperScript As Integer
        Dim pfmSubScript As Integer
        Dim pfmSuperScriptSize As Integer
        Dim pfmSubScriptSize As Integer
        Dim pfmUnderlineOffset As Integer
        Dim pfmUnderlineWidth As Integer
        Dim pfmDoubleUpperUnderlineOffset As Integer
        Dim pfmDoubleLowerUnderlineOffset As Integer
        Dim pfmDoubleUpperUnderlineWidth As Integer
        Dim pfmDoubleLowerUnderlineWidth As Integer
        Dim pfmStrikeOutOffset As Integer
        Dim pfmStrikeOutWidth As Integer
        Dim pfmKernPairs As Integer
        Dim pfmKernTracks As Integer
        Dim drvDeviceType As String = ""
        Dim drvWindowsName As String = ""
        Dim drvPSname As String = ""
        Dim pfmExtentTable() As Integer


        '// File PFM Header 
        PFMfile_GetInfo_Header(pfmStream, pfmVersion, pfmFileSize, pfmCopyright, pfmType, pfmPoint, pfmResVert, pfmResHorz, _
                        pfmAscent, pfmIntLeading, pfmExtLeading, pfmItalic, pfmUnderline, pfmStrikeout, pfmWeight, pfmCharSet, _
                        pfmPixWidth, pfmPixHeight, pfmPitchAndFamily, pfmAvgWidth, pfmMaxWidth, pfmFirstChar, pfmLastChar, _
                        pfmDefaultChar, pfmBreakChar, pfmWidthBytes, pfmDeviceOffset, pfmFaceOffset, pfmBitsPointer, pfmBitsOffset)

        '// Extension PFM Information
        PFMfile_GetInfo_Extension(pfmStream, pfmXtnSize, pfmExtMetricsOffset, pfmExtentTableOffset, pfmOriginTableOffset, pfmPairKernTableOffset, _
                        pfmTrackKernTableOffset, pfmDriverInfoPSnameOffset, pfmReserved)

        '// Extended Text Metrics Info
        PFMfile_GetInfo_ExtendedTextMetrics(pfmStream, pfmEtmSize, pfmPtSizeX20, pfmOrientation, pfmMasterHeight, pfmMinScale, pfmMaxScale, _
                        pfmMasterUnits, pfmCapHeight, pfmXheight, pfmLowcaseAscent, pfmLowcaseDescent, pfmSlant, pfmSuperScript, pfmSubScript, _
                        pfmSuperScriptSize, pfmSubScriptSize, pfmUnderlineOffset, pfmUnderlineWidth, pfmDoubleUpperUnderlineOffset, pfmDoubleLowerUnderlineOffset, _
                        pfmDoubleUpperUnderlineWidth, pfmDoubleLowerUnderlineWidth, pfmStrikeOutOffset, pfmStrikeOutWidth, pfmKernPairs, pfmKernTracks)

        '// PS Driver Info 
        PFMfile_GetInfo_PSDriverInfo(pfmStream, drvDeviceType, drvWindowsName, drvPSname)

        '// Get the Extent Table (pt sizes * 2 bytes ea)
        ReDim pfmExtentTable(0)
        ' The table end comes from the header's declared file size, not from the stream length.
        ' Bytes past that size are never read, and a declared size shorter than the table yields
        ' fewer entries.
        PFMfile_GetInfo_ExtentTable(pfmStream, pfmFileSize, pfmExtentTableOffset, pfmExtentTable)

    End Sub

    '// Build a PFM informational stream
    '// ================================

    Private Sub PFM_BuildStream(ByVal pfmStream As System.IO.Stream, ByVal pfmAscent As Integer, ByVal pfmDescent As Integer, _
                                ByRef pfmCharWidths() As Integer, ByRef pfmCharNames() As String, _
                                ByVal pfmFirstCharIdx As Integer, ByVal pfmLastCharIdx As Integer, ByVal pfmFontName As String)

        '// Purpose: Create a PFM font metrics file from the specified font.
        '//____ Create an Adobe Type Manager Font File ______________________
        '// This creates the PFM metrics of an ATM Type 1 font (PFB & PFM)
        '//  as bytes written to the given stream.

        Dim pfmPtSizeX20 As Integer = 240
        ' Cap height, x-height and lowercase ascent are all fixed at 880, and lowercase descent at
        ' 120, in a 1000-unit design, whatever the font. Only the bounding-box values, widths,
        ' names, character range and font name come from the caller. The 240 above is a 12-point
        ' size times 20.
        Dim pfmCapHeight As Integer = 880
        Dim pfmXheight As Integer = 880
        Dim pfmLowcaseAscent As Integer = 880
        Dim pfmLowcaseDescent As Integer = 120

        ' Each section is built into its own array and written only at the end. The header needs
        ' the total file length, and the extension needs the extent table's offset; both depend on
        ' the sizes of the driver info and the extent table.
        Dim byteExtentTable() As Byte
        Dim byteExtText_Metrics() As Byte
        Dim byteDriver_Info() As Byte
        Dim drvInfoLocation As Integer
        Dim extentLocation As Integer
        Dim byteExtension() As Byte
        Dim byteHeader() As Byte

        '// Build the 4 sections of the file

        '// Extended Text Metrics
        byteExtText_Metrics = PFM_BuildExtendedTextMetricsBytes(pfmPtSizeX20, pfmCapHeight, pfmXheight, pfmLowcaseAscent, pfmLowcaseDescent)

        '// PS Driver Info
        byteDriver_Info = PFM_BuildPSDriverInfoBytes(pfmFontName, pfmFontName)

        '// Extent Table
        byteExtentTable = PFM_BuildExtentTableBytes(pfmCharWidths, pfmCharNames, pfmFirstCharIdx, pfmLastCharIdx)

        '// Extension

        '// Calculate the offsets to the sections
        drvInfoLocation = &HC7 + byteDriver_Info.Length
        ' The layout is header 117 + extension 30 + ETM 52, so driver info starts at 199 (0xC7)
        ' and the extent table directly after it. drvInfoLocation above is therefore the extent
        ' table's start. The constant 210 is 199 plus the 11 bytes of PostScript and its NUL,
        ' which is where the second driver-info string begins.
        extentLocation = 210
        ' PFM_BuildExtensionBytes takes the extent-table offset first and the driver-info name
        ' offset second, so drvInfoLocation fills the extent slot and 210 fills the name slot.
        ' Example: for an 11-character font name, the driver info is 35 bytes and the extent table
        ' starts at 199 + 35 = 234.
        byteExtension = PFM_BuildExtensionBytes(drvInfoLocation, extentLocation)

        '//  Create the Header section data
        Dim fileLength As Integer

        '//File length = sum of the lengths of the 4 sections plus the header
        fileLength = byteExtText_Metrics.Length + byteDriver_Info.Length + byteExtentTable.Length + byteExtension.Length + 117
        ' fileLength above totals all five sections. With the 35-byte driver info from the earlier
        ' example and a 448-byte table for codes 32..255, it is 117 + 30 + 52 + 35 + 448 = 682.
        ' Type 129, 10 points and 300 dpi are used for every font built here.
        Dim pfmType As Integer = 129        '//Nonproportional non-mulitbyte
        Dim pfmPoint As Integer = 10
        Dim pfmResVert As Integer = 300
        Dim pfmResHorz As Integer = 300
        Dim pfmLeadSmall As Integer

        '//Compute font offsets in file
        If (pfmAscent - pfmDescent) < 1000 Then
            ' A font whose ascent-to-descent span is 1000 units or less gets zero leading. The
            ' value therefore never goes negative.
            pfmLeadSmall = 0
        Else
            ' The descent comes from the bounding box's lower edge and is normally negative, so it
            ' widens the span. Example: 900 - (-250) = 1150, giving 150.
            pfmLeadSmall = pfmAscent - pfmDescent - 1000
        End If

        ' The external leading of 196 and the weight of 400 are fixed for every font built by this
        ' module.
        Dim pfmLeadSpace As Integer = 196
        Dim pfmWeight As Integer = 400
        ' Through the named arguments below, 2 becomes the header's character-set byte, 0x30 its
        ' pitch-and-family byte, and 0 its default-character byte.
        Dim pfmItalic2 As Byte = 2
        Dim pfmFamilyH As Integer = &H30
        Dim pfmDeviceNameOffset As Integer = 0

        ' The header is built last because it is the only section that needs fileLength, the sum
        ' of every other section's size.
        byteHeader = PFM_BuildHeaderBytes(fileLength, _
                                    pfmType, pfmPoint, pfmResVert, pfmResHorz, _
                                    pfmAscent, pfmLeadSmall, pfmLeadSpace, pfmWeight, pfmCharSet:=pfmItalic2, pfmPitchAndFamily:=pfmFamilyH, _
                                    pfmFirstChar:=pfmFirstCharIdx, pfmLastChar:=pfmLastCharIdx, pfmDefaultChar:=pfmDeviceNameOffset)

        '//Update the File Stream with the data
        pfmStream.Position = 0
        ' The write order must match the offsets computed above: header, extension, ETM, driver
        ' info, then extent table. Reordering these calls would leave the stored offsets pointing
        ' at the wrong bytes. Position is reset so writing starts at byte 0.
        pfmStream.Write(byteHeader, 0, byteHeader.Length)
        pfmStream.Write(byteExtension, 0, byteExtension.Length)
        pfmStream.Write(byteExtText_Metrics, 0, byteExtText_Metrics.Length)
        pfmStream.Write(byteDriver_Info, 0, byteDriver_Info.Length)
        pfmStream.Write(byteExtentTable, 0, byteExtentTable.Length)

    End Sub

    ''' <summary>
    ''' One 2-byte little-endian width is produced for every code from firstCharIdx through
    ''' lastCharIdx. charNames must have an element for each of those codes.
    ''' </summary>
    Private Function PFM_BuildExtentTableBytes(ByRef charWidths() As Integer, ByRef charNames() As String, _
                                           ByVal firstCharIdx As Integer, ByVal lastCharIdx As Integer) As Byte()
        Dim pfmAvgWidth As Integer

        ' Entry count example: codes 32..255 give 224 entries, which is 448 bytes.
        Dim byteLeng As Integer = (lastCharIdx - firstCharIdx) + 1
        Dim charCount As Integer = charWidths.Length
        ' A new Byte array starts zeroed. Codes that are skipped below therefore keep width 0
        ' without an explicit write.
        Dim byteExtentTbl((byteLeng * 2) - 1) As Byte
        Dim idx2 As Integer
        Dim idx1 As Integer

        '//Extent Table - 2 bytes for each char size offset in the font
        For idx1 = firstCharIdx To lastCharIdx
            ' Codes with no glyph name keep width 0. A named code past the end of charWidths also
            ' gets 0 instead of an out-of-range read.
            If (charNames(idx1) <> "") Then
                If (idx1 < charCount) Then
                    pfmAvgWidth = charWidths(idx1)
                Else : pfmAvgWidth = 0
                End If
                ' Only the low two bytes of the width are kept, low byte first. For example, 667
                ' becomes 9B 02, which PFMfile_GetInfo_ExtentTable decodes back to 667.
                PFA_4BytesFromLONG(pfmAvgWidth, 0, 0, _
                        byteExtentTbl((idx2 * 2) + 1), byteExtentTbl(idx2 * 2))
            End If
            ' The slot index advances for every code, named or not, so slot k always belongs to
            ' code firstCharIdx + k.
            idx2 = idx2 + 1
        Next idx1

        Return byteExtentTbl

    End Function

    ''' <summary>
    ''' The block is three NUL-terminated strings: the device type, then the two names passed in. It
    ''' is sized so the three terminators come for free from the zeroed array.
    ''' </summary>
    Private Function PFM_BuildPSDriverInfoBytes(ByVal pfmWindowsName As String, ByVal pfmPostscriptName As String) As Byte()
        Dim idx1 As Integer

        Dim byteDriverInfo(0) As Byte
        Dim pfmDeviceType As String = "PostScript"
        Dim pfmDriverInfoLength As Integer

        ' Example: with an 11-character name passed for both arguments, the length is 10 + 11 + 11
        ' + 3 = 35 bytes.
        pfmDriverInfoLength = Len(pfmDeviceType) + Len(pfmWindowsName) + Len(pfmPostscriptName) + 3
        ReDim byteDriverInfo(0 To pfmDriverInfoLength - 1)

        '//  First Device Name & null terminator
        Dim idx As Integer = 0
        ' The device type fills indices 0..9, and index 10 stays 0 as its terminator. Asc returns
        ' one code-page byte per character, so each character takes exactly one byte.
        For idx1 = 1 To Len(pfmDeviceType)
            byteDriverInfo(idx + (idx1 - 1)) = Asc(Mid(pfmDeviceType, idx1, 1))
        Next idx1
        ' The second string starts at index 11. PFM_BuildHeaderBytes points its face offset there,
        ' since 199 + 11 = 210.
        idx = Len(pfmDeviceType) + 1
        '//  Then Postscript Name & null terminator
        For idx1 = 1 To Len(pfmPostscriptName)
            byteDriverInfo(idx + (idx1 - 1)) = Asc(Mid(pfmPostscriptName, idx1, 1))
        Next idx1
        ' The third string's start is computed from the Windows name's length. PFM_BuildStream
        ' passes the same name for both arguments, so it begins right after the second string's
        ' NUL, at index 23 for an 11-character name.
        idx = Len(pfmDeviceType) + 1 + Len(pfmWindowsName) + 1
        '//  Then Windows Name & null terminator
        For idx1 = 1 To Len(pfmWindowsName)
            byteDriverInfo(idx + (idx1 - 1)) = Asc(Mid(pfmWindowsName, idx1, 1))
        Next idx1

        Return byteDriverInfo

    End Function

    ''' <summary>
    ''' The 52 bytes are 26 little-endian 16-bit words in the same order that
    ''' PFMfile_GetInfo_ExtendedTextMetrics reads them. Five values come from the caller; the rest
    ''' are fixed defaults in 1000-unit master space.
    ''' </summary>
    Private Function PFM_BuildExtendedTextMetricsBytes(ByVal pfmPtSizeX20 As Integer, ByVal pfmCapHeight As Integer, ByVal pfmXheight As Integer, _
                                            ByVal pfmLowcaseAscent As Integer, ByVal pfmLowcaseDescent As Integer) As Byte()

        '  Converts the 4-byte LONG values into 2 byte INTEGER values
        '  stored as seperate Low & High byte values
        Dim byteExtTextMetrics(51) As Byte
        ' A single Integer is reused for every field because PFA_4BytesFromLONG takes its value
        ' ByRef.
        Dim tmp As Integer

        '// Basically taken from Windows 3.0 ATM.

        '//Extended Text Metrics
        Dim pfmEtmSize As Integer = 52      '//Expect 52 values for Win3.1
        Dim pfmOrientation As Integer = 0
        ' Master height and master units of 1000 state that every other metric in this block is
        ' expressed in a 1000-unit design space.
        Dim pfmMasterHeight As Integer = 1000
        Dim pfmMinScale As Integer = 3
        Dim pfmMaxScale As Integer = &H3E8 '1000
        Dim pfmMasterUnits As Integer = &H3E8 '1000
        Dim pfmSlant As Integer = 0
        ' Negative values are stored as the low 16 bits of their two's complement. -500 becomes 0C
        ' FE, which the reader turns back into -500 with its 16-bit sign width.
        Dim pfmSuperScript As Integer = -500
        Dim pfmSubScript As Integer = 250
        Dim pfmSuperScriptSize As Integer = 500
        Dim pfmSubScriptSize As Integer = 500
        Dim pfmUnderlineOffset As Integer = 100
        Dim pfmUnderlineWidth As Integer = 50
        Dim pfmDoubleUpperUnderlineOffset As Integer = 50
        Dim pfmDoubleLowerUnderlineOffset As Integer = 100
        Dim pfmDoubleUpperUnderlineWidth As Integer = 25
        Dim pfmDoubleLowerUnderlineWidth As Integer = 25
        Dim pfmStrikeOutOffset As Integer = 405
        Dim pfmStrikeOutWidth As Integer = 50
        Dim pfmKernPairs As Integer = 0      '4 bytes per pair
        Dim pfmKernTracks As Integer = 0     '8 bytes per track

        '// Extended Text Metrics
        tmp = pfmEtmSize                            '//Define a temp LONG value
        ' Nothing and 0 passed for the upper bytes bind to temporaries, so only the low word
        ' reaches the array. Each field's low byte goes at the even index and its high byte at the
        ' odd index.
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, _
                            byteExtTextMetrics(1), byteExtTextMetrics(0))       '// value of ext.. text metrics length
        tmp = pfmPtSizeX20
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(3), byteExtTextMetrics(2))    ' value of avg ptsize(w/o decimal, * 20)
        tmp = pfmOrientation
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(5), byteExtTextMetrics(4))    '// up/down printing
        tmp = pfmMasterHeight
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(7), byteExtTextMetrics(6))    '// use with pfmMasterUnits
        tmp = pfmMinScale
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(9), byteExtTextMetrics(8))
        tmp = pfmMaxScale
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(11), byteExtTextMetrics(10))   '// 1000d
        tmp = pfmMasterUnits
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(13), byteExtTextMetrics(12))
        tmp = pfmCapHeight
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(15), byteExtTextMetrics(14))    '// in master units
        tmp = pfmXheight
        PFA_4BytesFromLONG(tmp, Nothing, 0, byteExtTextMetrics(17), byteExtTextMetrics(16))
        tmp = pfmLowcaseAscent
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(19), byteExtTextMetrics(18))
        tmp = pfmLowcaseDescent
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(21), byteExtTextMetrics(20))
        tmp = pfmSlant
        ' Slant 0 describes an upright font; the builder never derives it from the font's italic
        ' angle.
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(23), byteExtTextMetrics(22))    '// Italic angle * -10
        tmp = pfmSuperScript
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(25), byteExtTextMetrics(24))
        tmp = pfmSubScript
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(27), byteExtTextMetrics(26))
        tmp = pfmSuperScriptSize
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(29), byteExtTextMetrics(28))
        tmp = pfmSubScriptSize
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(31), byteExtTextMetrics(30))
        tmp = pfmUnderlineOffset
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(33), byteExtTextMetrics(32))    '// reletive to baseline to underline pos
        tmp = pfmUnderlineWidth
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(35), byteExtTextMetrics(34))
        tmp = pfmDoubleUpperUnderlineOffset
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(37), byteExtTextMetrics(36))
        tmp = pfmDoubleLowerUnderlineOffset
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(39), byteExtTextMetrics(38))
        tmp = pfmDoubleUpperUnderlineWidth
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(41), byteExtTextMetrics(40))
        tmp = pfmDoubleLowerUnderlineWidth
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(43), byteExtTextMetrics(42))
        tmp = pfmStrikeOutOffset
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(45), byteExtTextMetrics(44))    '// reletive to baseline to strkout pos
        tmp = pfmStrikeOutWidth
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(47), byteExtTextMetrics(46))
        tmp = pfmKernPairs
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(49), byteExtTextMetrics(48))
        tmp = pfmKernTracks
        PFA_4BytesFromLONG(tmp, 0, 0, byteExtTextMetrics(51), byteExtTextMetrics(50))

        Return byteExtTextMetrics

    End Function

    ''' <summary>
    ''' The 30-byte extension is a 2-byte size followed by seven 4-byte little-endian values. Here
    ''' only the extent-table offset and the driver-info name offset vary; the origin and kern table
    ''' offsets are 0.
    ''' </summary>
    Private Function PFM_BuildExtensionBytes(ByVal pfmExtentTableOffset As Integer, ByVal pfmDriverInfoPSnameOffset As Integer) As Byte()
        '  Converts the 4-byte LONG values into 2 and 4 byte values
        '  stored as seperate Low & High byte values

        ' Updates the extenstion information section of the PFM file
        Dim byteExtension(29) As Byte        '//30 bytes of info
        Dim tmp As Integer
        Dim pfmXtnSize As Integer = 30
        ' 0x93 is 147, which is 117 + 30: the ETM block directly follows this extension, and the
        ' reader uses the same fixed offset.
        Dim pfmExtMetricsOffset As Integer = &H93
        Dim pfmOriginTableOffset As Integer = 0
        Dim pfmPairKernTableOffset As Integer = 0
        Dim pfmTrackKernTableOffset As Integer = 0
        Dim pfmReserved As Integer = 0

        tmp = pfmXtnSize
        ' The size field is 2 bytes at indices 0..1. The 4-byte fields then start at index 2, so
        ' each field below begins four bytes after the previous one.
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteExtension(1), byteExtension(0))
        tmp = pfmExtMetricsOffset
        ' Writing all four bytes, highest index as ByteHigh, gives a little-endian Long. 147
        ' becomes 93 00 00 00.
        PFA_4BytesFromLONG(tmp, byteExtension(5), byteExtension(4), byteExtension(3), byteExtension(2))
        tmp = pfmExtentTableOffset
        PFA_4BytesFromLONG(tmp, byteExtension(9), byteExtension(8), byteExtension(7), byteExtension(6))
        tmp = pfmOriginTableOffset
        PFA_4BytesFromLONG(tmp, byteExtension(13), byteExtension(12), byteExtension(11), byteExtension(10))
        tmp = pfmPairKernTableOffset
        PFA_4BytesFromLONG(tmp, byteExtension(17), byteExtension(16), byteExtension(15), byteExtension(14))
        tmp = pfmTrackKernTableOffset
        PFA_4BytesFromLONG(tmp, byteExtension(21), byteExtension(20), byteExtension(19), byteExtension(18))
        tmp = pfmDriverInfoPSnameOffset
        PFA_4BytesFromLONG(tmp, byteExtension(25), byteExtension(24), byteExtension(23), byteExtension(22))
        tmp = pfmReserved
        PFA_4BytesFromLONG(tmp, byteExtension(29), byteExtension(28), byteExtension(27), byteExtension(26))

        Return byteExtension

    End Function

    Private Function PFM_BuildHeaderBytes(ByVal pfmSize As Integer, _
                                 ByVal pfmType As Integer, ByVal pfmPoint As Integer, ByVal pfmResVert As Integer, ByVal pfmResHorz As Integer, _
                                 ByVal pfmAscent As Integer, ByVal pfmIntLeading As Integer, ByVal pfmExtLeading As Integer, ByVal pfmWeight As Integer, _
                                 ByVal pfmCharSet As Byte, ByVal pfmPitchAndFamily As Integer, ByVal pfmFirstChar As Integer, ByVal pfmLastChar As Integer, _
                                 ByVal pfmDefaultChar As Integer) As Byte()

        '  Converts the 4-byte LONG values into 1, 2 and 4 byte values
        '  stored as seperate Low & High byte values

        pfmType = 129
        ' Type and point are reassigned here, so the values the caller passes for them do not
        ' reach the header.
        pfmPoint = 10

        ' The header is exactly 117 zeroed bytes. Fields not written below, such as italic,
        ' underline and strikeout at 80..82, stay 0.
        Dim byteHeader(0 To 116) As Byte
        Dim pfmVersion As Integer = &H100       'Win3.1

        Dim pfmPixWidth As Integer = 0
        Dim pfmPixHeight As Integer = 1000
        Dim pfmAvgWidth As Integer = 500
        Dim pfmMaxWidth As Integer = 1000
        Dim pfmBreakChar As Integer = 0
        Dim pfmWidthBytes As Integer = 0
        ' 199 is where the driver info's device-type string begins, and 210 is where its second
        ' string begins (199 + 10 + 1).
        Dim pfmDeviceOffset As Integer = 199
        Dim pfmFaceOffset As Integer = 210
        Dim pfmBitsPointer As Integer = 0
        Dim pfmBitsOffset As Integer = 0

        Dim pfmCopyright As String = "Copyright Shmopyright"
        Dim abc As Integer
        Dim tmp As Integer

        abc = Len(pfmCopyright)

        '// Copyright string
        If (abc > 59) Then
            abc = 59
        End If

        '// PFM Header Data
        tmp = pfmVersion
        ' Version 0x100 is written low byte first, as 00 01.
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteHeader(1), byteHeader(0))
        tmp = pfmSize
        ' The total file length from PFM_BuildStream goes in bytes 2..5, little-endian.
        PFA_4BytesFromLONG(tmp, byteHeader(5), byteHeader(4), byteHeader(3), byteHeader(2))
        For tmp = 1 To abc
            byteHeader(6 + tmp - 1) = Asc(Mid$(pfmCopyright, tmp, 1))
        Next tmp
        tmp = pfmType
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteHeader(67), byteHeader(66))
        tmp = pfmPoint
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteHeader(69), byteHeader(68))
        tmp = pfmResVert
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteHeader(71), byteHeader(70))
        tmp = pfmResHorz
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteHeader(73), byteHeader(72))
        tmp = pfmAscent
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteHeader(75), byteHeader(74))            '// from top of em sq. to baseline for caps
        tmp = pfmIntLeading
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteHeader(77), byteHeader(76))            '// baseline - base seperation
        tmp = pfmExtLeading
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteHeader(79), byteHeader(78))            '// anticipated leading space between lines of text
        tmp = pfmWeight
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteHeader(84), byteHeader(83))            '// stroke weight
        tmp = pfmCharSet
        ' Only the low byte of the character-set value is stored; the other three byte arguments
        ' are discarded literals.
        PFA_4BytesFromLONG(tmp, 0, 0, 0, byteHeader(85))           '// font's character set
        tmp = pfmPixWidth
        PFA_4BytesFromLONG(tmp, 0, 0, byteHeader(87), byteHeader(86))
        tmp = pfmPixHeight
        PFA_4BytesFromLONG(tmp, 0, 0, byteHeader(89), byteHeader(88))
        tmp = pfmPitchAndFamily
        PFA_4BytesFromLONG(tmp, 0, 0, 0, byteHeader(90))
        tmp = pfmAvgWidth
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteHeader(92), byteHeader(91))
        tmp = pfmMaxWidth
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteHeader(94), byteHeader(93))
        tmp = pfmFirstChar
        ' The first and last character codes are single bytes, so codes above 255 cannot be
        ' represented in this header.
        PFA_4BytesFromLONG(tmp, 0, 0, 0, byteHeader(95))
        tmp = pfmLastChar
        PFA_4BytesFromLONG(tmp, 0, 0, 0, byteHeader(96))
        tmp = pfmDefaultChar
        PFA_4BytesFromLONG(tmp, 0, 0, 0, byteHeader(97))
        tmp = pfmBreakChar
        PFA_4BytesFromLONG(tmp, 0, 0, 0, byteHeader(98))
        tmp = pfmWidthBytes
        PFA_4BytesFromLONG(tmp, Nothing, Nothing, byteHeader(100), byteHeader(99))
        tmp = pfmDeviceOffset
        ' Each offset is 4 bytes with index 104/108/112/116 as the high byte, matching the indices
        ' PFMfile_GetInfo_Header reads.
        PFA_4BytesFromLONG(tmp, byteHeader(104), byteHeader(103), byteHeader(102), byteHeader(101))
        tmp = pfmFaceOffset
        PFA_4BytesFromLONG(tmp, byteHeader(108), byteHeader(107), byteHeader(106), byteHeader(105))
        tmp = pfmBitsPointer
        PFA_4BytesFromLONG(tmp, byteHeader(112), byteHeader(111), byteHeader(110), byteHeader(109))
        tmp = pfmBitsOffset
        PFA_4BytesFromLONG(tmp, byteHeader(116), byteHeader(115), byteHeader(114), byteHeader(113))

        Return byteHeader

    End Function

    '------------------------------------------------------------------------------
    '======================== Installing/Uninstalling Font =========================
    '------------------------------------------------------------------------------

    Public Function PFM_InstallFontFilePrivate(ByVal pfmFileName As String, _
                                                ByVal pfbFileName As String) As Boolean

        '// Purpose: Install a font for the current application (private font)

        '// Registers the PFM + PFB file pair with AddFontResourceEx (FR_PRIVATE)
        '//  so that the font is visible to this process only.

        Dim numFonts As Integer
        Dim fntName As String

        ' AddFontResourceEx accepts a Type 1 font as its metrics and outline paths joined by a
        ' vertical bar, PFM first. FR_PRIVATE keeps the font visible only to this process, and
        ' Windows drops it when the process ends.
        fntName = pfmFileName & "|" & pfbFileName & vbNullChar
        ' The return value is the number of fonts added; 0 means the pair was not loaded.
        numFonts = AddFontResourceEx(fntName, FR_PRIVATE, 0)

        '// Post a WM_FONTCHANGE message to all top-level windows 
        Dim lng_hWnd As New IntPtr(HWND_BROADCAST)
        ' PostMessage queues WM_FONTCHANGE to every top-level window and returns at once without
        ' waiting for any of them. Its result is not checked.
        PostMessage_Long(lng_hWnd, WM_FONTCHANGE, System.IntPtr.Zero, System.IntPtr.Zero)

        '// Return value of AddFontResourceEx() Is the number of fonts installed.
        PFM_InstallFontFilePrivate = (numFonts <> 0)

    End Function

    '------------------------------------------------------------------------------

    Public Function PFM_UninstallFontFilePrivate(ByVal pfmFileName As String, _
                                                ByVal pfbFileName As String) As Boolean

        '// Purpose: Remove a previously installed font from the Windows environment

        Dim numFonts As Integer
        Dim fntName As String

        ' RemoveFontResourceEx must be given the same file list and the same flags used when the
        ' font was added, which is why FR_PRIVATE is passed here too.
        fntName = pfmFileName & "|" & pfbFileName
        numFonts = RemoveFontResourceEx( _
                    fntName, FR_PRIVATE, 0)

        '// Post a WM_FONTCHANGE message to all top-level windows 
        Dim lng_hWnd As New IntPtr(HWND_BROADCAST)
        ' Windows are told about the removal the same way as about the install, with a queued
        ' broadcast.
        PostMessage_Long(lng_hWnd, WM_FONTCHANGE, System.IntPtr.Zero, System.IntPtr.Zero)

        '//  Return value of RemoveFontResourceEx() Is the number of fonts removed.
        PFM_UninstallFontFilePrivate = (numFonts <> 0)

    End Function

    '------------------------------------------------------------------------------
    '============================ PFB File Processing =============================
    '------------------------------------------------------------------------------

    Private Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal strStartPos As Integer, ByVal strLength As Integer) As String

        '// Purpose: Get a String from a section of Byte Array

        Dim byteArrayLength As Integer = byteArray.Length

        '// Make sure you do not go beyond the end of the array
        If ((byteArrayLength - ((strStartPos + strLength) - 1)) < 1) Then
            ' The length is clamped so the range ends at the array's last element. Example: for a
            ' 10-byte array, start 8 and length 5 gives 10 - 12 = -2, so the length becomes 2 and
            ' only bytes 8 and 9 are read.
            strLength = byteArrayLength - strStartPos
        End If

        ' A start at or past the end of the array yields a length below 1, and an empty string is
        ' returned instead of calling GetString.
        If (strLength < 1) Then : ArrayB_GetString = "" : Exit Function
        End If

        Dim tempStr As String
        ' Encoding.Default turns the bytes into text. Which characters bytes above 127 become
        ' depends on the runtime's default encoding, while ASCII bytes map one-to-one.
        tempStr = System.Text.Encoding.Default.GetString(byteArray, strStartPos, strLength)

        Return tempStr

    End Function

    ''' <summary>
    ''' ByteHigh through ByteLow are assembled into an unsigned 32-bit value. When NumBitsForSIGN is
    ''' n &gt; 0, any value above 2^(n-1) - 1 is treated as n-bit two's complement: 0xFF38 with n =
    ''' 16 gives 65336 - 65536 = -200. With n = 0, values at or above 2^31 cannot fit an Integer and
    ''' CInt raises OverflowException.
    ''' </summary>
    Private Function PFA_4BytesToLONG(ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte, _
                                        NumBitsForSIGN As Integer, reverseBytes As Boolean) As Integer

        '// Purpose: Convert a 4-byte value to Long and translates
        '//  the high's BIT into the high bit sign of the Long 

        Dim lngVal As Integer = 0

        Dim bytArr(0 To 3) As Byte
        ' Every call in this module passes False, so ByteLow always lands in element 0.
        If (reverseBytes = False) Then
            bytArr(0) = ByteLow
            bytArr(1) = ByteMidL
            bytArr(2) = ByteMidH
            bytArr(3) = ByteHigh
        Else
            bytArr(3) = ByteLow
            bytArr(2) = ByteMidL
            bytArr(1) = ByteMidH
            bytArr(0) = ByteHigh
        End If

        ' BitConverter.ToUInt32 reads in host byte order. On a little-endian host, element 0 is
        ' the least significant byte, which matches the array filled above.
        Dim ui32 As UInt32 = BitConverter.ToUInt32(bytArr, 0)

        If (NumBitsForSIGN > 0) Then
            ' Only the sign bit of the stated width is tested. The caller must have left the bytes
            ' above that width zero, or the subtraction produces a value no n-bit field could
            ' hold.
            If (ui32 > ((Math.Pow(2, NumBitsForSIGN - 1)) - 1)) Then
                '// Negative value to return
                ' Value := 2's Complement - 2^(lngLenInBits)
                lngVal = CInt(ui32 - (2 ^ (NumBitsForSIGN)))
            Else
                lngVal = CInt(ui32)
            End If
        Else
            ' With no sign width, the raw unsigned value is returned. Callers use this for
            ' lengths, offsets and counts.
            lngVal = CInt(ui32)
        End If

        Return lngVal

    End Function

    '  -------------------------------------------------------------------
    '  ------------------- Type 1 Font level Decrypt ---------------------
    '  -------------------------------------------------------------------

    Private Function PFA_DecryptByteArray_Step1(ByRef inpByteArray() As Byte, ByVal inpByteCount As Integer) As Boolean

        '// Purpose: Call the Decrypt routine on a range of bytes
        '//  using the STEP 1 - Type 1 font level decrypt algorithm

        Dim byteCtr As Integer
        ' 55665 is the eexec key. initializeR is passed ByRef, so the key state advances with each
        ' byte and carries across the whole range. The bytes are decrypted in place.
        Dim initializeR As UInt16 = 55665

        '// Step 1 - Type 1 font level decrypt key algorithm
        For byteCtr = 0 To (inpByteCount - 1)
            ' Only the first inpByteCount bytes are touched, and the array must hold at least that
            ' many.
            inpByteArray(byteCtr) = PFA_DecryptByte(inpByteArray(byteCtr), initializeR)
        Next byteCtr

    End Function

    Private Function PFA_DecryptByteArray_Step2(ByRef inpByteArray() As Byte, ByVal inpByteCount As Integer) As Boolean

        '// Purpose: Call the Decrypt routine on a range of bytes
        '//  using the STEP 2 - Type 1 CharStrings decrypt algorithm

        Dim byteCtr As Integer
        ' 4330 is the CharString key. Each call starts from a fresh key, so each CharString or
        ' Subrs entry has to be passed in its own call rather than concatenated.
        Dim initializeR As UInt16 = 4330

        '// Step 2 - Type 1 Charstrings encrypt key algorithm
        For byteCtr = 0 To (inpByteCount - 1)
            inpByteArray(byteCtr) = PFA_DecryptByte(inpByteArray(byteCtr), initializeR)
        Next byteCtr

    End Function


    ''' <summary>
    ''' One step of the Type 1 decryption. The plain byte is the cipher byte XOR the high byte of R,
    ''' and R then advances using the cipher byte, not the plain one. Example: cipher 0x00 with R =
    ''' 55665 gives plain 217 (55665 &gt;&gt; 8), and R becomes (55665 * 52845 + 22719) mod 65536 =
    ''' 56284.
    ''' </summary>
    Private Function PFA_DecryptByte(ByVal inpByteC As UInt16, ByRef cypherValR As UInt16) As UInt16

        '// Purpose: Use the Encrypt/Decipher algorithm with an input byte

        Dim const_C1 As UInt16 = 52845      '// Multiplication constant
        Dim const_C2 As UInt16 = 22719      '// Addition constant

        Dim singByt As UInt16 = 0

        ' For a byte input, the XOR below stays under 256 because only R's high byte, at most 255,
        ' takes part.
        singByt = cypherValR >> 8

        '// Plain byte = cipher byte XOR (R >> 8)
        Dim outpByteC As UInt16 = inpByteC Xor singByt

        '// R = ((cipher byte + R) * c1 + c2) modulo 65536
        Dim undoubleR As Long = inpByteC
        ' A Long holds the intermediate product. (255 + 65535) * 52845 + 22719 is about 3.5
        ' billion, which would overflow a 32-bit Integer.
        undoubleR = undoubleR + cypherValR
        undoubleR = (undoubleR * const_C1) + const_C2
        ' After the modulo the value fits a UInt16, so the implicit Long-to-UInt16 assignment
        ' below cannot overflow.
        undoubleR = undoubleR Mod 65536
        cypherValR = undoubleR

        ' The caller's key has already been advanced through the ByRef parameter, so decrypting
        ' the next byte needs no further work from the caller.
        Return outpByteC

    End Function

    ''' <summary>
    ''' Turns a decrypted CharString into readable text: every operator or number becomes one token
    ''' followed by a space. PFAfile_GetDecryptedInfo depends on this form to find the two numbers
    ''' before hsbw.
    ''' </summary>
    Private Function PFA_DecodeCharStringBytes(ByRef inpBytes() As Byte, ByVal numBytes As Integer) As String

        '// Purpose: Convert the PFA CharString commands into text command names
        '//  with a space seperating the commands
        '// 
        '//  The format of the Byte is (MSB to LSB bit order) XXXX XXYY
        '//  Where X = 1 Op-nibble to determine the operation
        '//  Y = Sub-nibble 2nd byte to determine sub-operation
        '//
        '// CharString Command Ops Table
        '// ----------------------------
        '// Using numbers as Bytes
        '// Numerals not reference in this function are just number args
        '//  to the Ops.
        '//
        '// Hex	   Dec	    Name	    Example
        '//-----------------------------------------------
        '//     1	    1	 hstem	    y dy hstem
        '//     3	    3	 vstem	    x dx vstem
        '//     4	    4	 vmoveto	dy vmoveto
        '//     5	    5	 rlineto	dx dy       rlineto
        '//     6	    6	 hlineto	dx          hlineto
        '//     7	    7	 vlineto	dy          vlineto
        '//     8	    8	 rrcurveto	dx1  dy1    dx2 dy2     dx3 dy3     rrcurveto
        '//     9	    9	 closepath	------      closepath
        '//     A	   10	 callsubr	Subr#       callsubr
        '//     B	   11	 return	    -------     return
        '//     C	   12	 escape	    --------    Add second byte to code before the comma as sub-op
        '//  12-00     0  dotsection	---------   dotsection
        '//  12-01     1  vstem3	    ---------   vstem3
        '//  12-02     2  hstem3	    ---------   hstem3
        '//  12-06     6  seac	        ---------   seac
        '//  12-07     7  sbw          ---------   sbw
        '//  12-0C    12  div          ---------   div
        '//  12-10    16  callothersubr -------    callothersubr
        '//  12-11    17  pop          ---------   pop
        '//  12-21    33  setcurrentpoint ------   setcurrentpoint
        '//     D	   13	 hsbw        sbx wx      hsbw
        '//     E	   14	 endchar	    --------    endchar
        '//    15	   21	 rmoveto     dx dy       rmoveto
        '//    16	   22	 hmoveto	    dx          hmoveto
        '//    1E	   30	 vhcurveto	    dy1 dx2 dy2 dx3     vhcurveto
        '//    1F	   31	hvcurveto       dx1 dy1 dx2 dy2     hvcurveto
        '//  32-246	           one byte-integers
        '//FF xx xx xx xx	   signed numbers   32 bits
        '//
        '//  The first 4 bytes of a CharString are skipped.


        Dim cmdOut As String = ""
        Dim newByte As Integer
        Dim nextByte As Integer
        Dim byteIdx As Integer
        Dim numArgs As Integer

        ' The loop starts at index 4, skipping the four leading random bytes of each decrypted
        ' CharString. A string of four bytes or fewer yields an empty result.
        For byteIdx = 4 To numBytes - 1

            newByte = inpBytes(byteIdx)
            ' Bytes below 32 are operators. Codes with no case here (0, 2, 15..20 and 23..29) add
            ' no name but still get a trailing space.
            If (newByte < &H20) Then
                ' 32 dec
                Select Case (newByte)

                    ' Each operator appends only its name; its arguments were already emitted as
                    ' the numbers before it, so the text keeps the stack order, for example 15 667
                    ' hsbw.
                    Case &H1        '//1 Command
                        cmdOut = cmdOut & "hstem"

                    Case &H3 '3
                        cmdOut = cmdOut & "vstem"

                    Case &H4
                        cmdOut = cmdOut & "vmoveto"

                    Case &H5
                        cmdOut = cmdOut & "rlineto"

                    Case &H6
                        cmdOut = cmdOut & "hlineto"

                    Case &H7
                        cmdOut = cmdOut & "vlineto"

                    Case &H8
                        cmdOut = cmdOut & "rrcurveto"

                    Case &H9
                        cmdOut = cmdOut & "closepath"

                    Case &HA
                        cmdOut = cmdOut & "callsubr"

                    Case &HB
                        cmdOut = cmdOut & "return"

                    Case &HC        ' 12 dec'ESCAPE - check the next byte for commands
                        ' Escape takes its sub-operator from the following byte, so an escape must
                        ' not be the last byte in the range. A sub-code with no match below adds
                        ' no name.
                        nextByte = inpBytes(byteIdx + 1)
                        If (nextByte = &H0) Then
                            cmdOut = cmdOut & "dotsection"
                        End If
                        If (nextByte = 1) Then '1
                            cmdOut = cmdOut & "vstem3"
                        End If
                        If (nextByte = 2) Then '2
                            cmdOut = cmdOut & "hstem3"
                        End If
                        If (nextByte = 6) Then '6
                            cmdOut = cmdOut & "seac"
                        End If
                        If (nextByte = 7) Then '7
                            cmdOut = cmdOut & "sbw"
                        End If
                        If (nextByte = &HC) Then    ' 12 dec
                            cmdOut = cmdOut & "div"
                        End If
                        If (nextByte = &H10) Then    '16 dec
                            cmdOut = cmdOut & "callothersubr"
                        End If
                        If (nextByte = &H11) Then    '17 dec
                            cmdOut = cmdOut & "pop"
                        End If
                        If (nextByte = &H21) Then  '33 dec
                            cmdOut = cmdOut & "setcurrentpoint"
                        End If
                        ' The sub-operator byte is consumed here so the loop does not also treat
                        ' it as an operator or number.
                        byteIdx = byteIdx + 1

                    Case &HD
                        cmdOut = cmdOut & "hsbw"

                    Case &HE
                        cmdOut = cmdOut & "endchar"

                    Case &H15       ' 21 dec
                        cmdOut = cmdOut & "rmoveto"

                    Case &H16       ' 22 dec
                        cmdOut = cmdOut & "hmoveto"

                    Case &H1E   '30
                        cmdOut = cmdOut & "vhcurveto"

                    Case &H1F   '31
                        cmdOut = cmdOut & "hvcurveto"

                End Select

            Else
                '// Starting after the 1-byte commands (above) are the number ranges:
                '// 1-byte number range   = 32 to 246 dec (value - 139)
                '// 2-byte integer range = 247 to 250 dec, (b0 - 247) * 256 + b1 + 108
                '// 2-byte negative integer range = 251 to 254 dec, -(b0 - 251) * 256 - b1 - 108
                '// 5-byte Number range = first byte is FF and the next 4 bytes are the 32 bit integer val
                If (newByte >= &H20 And newByte <= &HF6) Then
                    '///  32 to 246

                    cmdOut = cmdOut & (newByte - 139)
                    ' One-byte numbers occupy just this byte. Examples: 139 gives 0, 32 gives -107
                    ' and 246 gives 107.
                    byteIdx = byteIdx + 0

                End If
                If (newByte >= &HF7 And newByte <= &HFA) Then
                    '// 2-byte integer range
                    nextByte = inpBytes(byteIdx + 1)
                    ' Because & binds more loosely than +, the whole sum is computed before it is
                    ' appended. 247 0 gives 108, and 250 255 gives 768 + 255 + 108 = 1131.
                    cmdOut = cmdOut & ((newByte - &HF7) * 256) + nextByte + 108
                    byteIdx = byteIdx + 1

                End If
                If (newByte >= &HFB And newByte <= &HFE) Then
                    '// 2-byte negative integer range
                    nextByte = inpBytes(byteIdx + 1)
                    ' This range mirrors the positive one: 251 0 gives -108, and 254 255 gives
                    ' -1131. The second byte is consumed below.
                    cmdOut = cmdOut & (0 - ((newByte - &HFB) * 256) - nextByte - 108)
                    byteIdx = byteIdx + 1

                End If
                If (newByte = &HFF) Then
                    '// 32-bit standard integer range
                    cmdOut = cmdOut & (PFA_4BytesToLONG(inpBytes(byteIdx + 1), inpBytes(byteIdx + 2), inpBytes(byteIdx + 3), _
                                                        inpBytes(byteIdx + 4), 32, False))
                    ' The four bytes after 0xFF are read high byte first with a 32-bit sign, so FF
                    ' FF FF FF FF gives -1. Those four bytes are skipped here.
                    byteIdx = byteIdx + 4

                End If
            End If
            ' A space follows every token, including unknown operators, so numbers and names
            ' always stay separated in the output.
            cmdOut = cmdOut & " "
        Next byteIdx

        Return cmdOut

    End Function

    ''' <summary>
    ''' Uses the same loop and number forms as PFA_DecodeCharStringBytes, also skipping the first
    ''' four bytes, but maps operator codes to DICT key names. It adds the 28 and 29 number
    ''' prefixes.
    ''' </summary>
    Private Function CID_DecodeDICTbytes(ByRef inpBytes() As Byte, ByVal numBytes As Integer) As String

        '// Purpose: Convert the PFA Private DICT command codes into text command names
        '//  with a space seperating the command names
        '//
        '//
        '//  The format of the Byte is (MSB to LSB bit order) XXXX XXYY
        '//  Where X = 1 Op-nibble to determine the operation
        '//  Y = Sub-nibble 2nd byte to determine sub-operation
        '//
        '// Type 1 DICT Commands table
        '// --------------------------
        '// Using numbers as Bytes
        '// Numerals not reference in this function are just number args
        '//  to the Ops.
        '// Hex	   Dec	   Name        Example
        '//-----------------------------------------------
        '//     1	    1  version       Ver Core
        '//     2	    2  Notice        "Great Computer"
        '//     3	    3  FullName      "GreComp Bold"
        '//     4	    4  FamilyName    "GCompany"
        '//     5	    5  Weight        "Bold"
        '//     6	    6  FontBBox      50 -200 1200 838
        '// 7-13 are not used for CID fonts
        '//    14	   14  XUID          [7 70 ..]
        '//    15	   15  charset       5
        '// 16-20 Not used


        Dim cmdOut As String = ""
        Dim newByte As Integer
        Dim nextByte As Integer
        Dim byte3rd As Integer
        Dim byte4th As Integer
        Dim byteIdx As Integer
        Dim numArgs As Integer

        For byteIdx = 4 To numBytes - 1

            newByte = inpBytes(byteIdx)

            ' 28 and 29 introduce multi-byte integers and are sent to the number branch. Code 30
            ' is also kept out of the switch, but no number branch matches it, so it contributes
            ' only a separator.
            If (newByte < &H20 And newByte <> &H1C And newByte <> &H1D And newByte <> &H1E) Then
                ' 32 dec
                Select Case (newByte)

                    '0
                    Case &H0
                        ' Code 0 maps to version here, so the names are one step lower than the
                        ' numbering in the table above.
                        cmdOut = cmdOut & "version"
                    '1
                    Case &H1
                        cmdOut = cmdOut & "Notice"
                    '2
                    Case &H2
                        cmdOut = cmdOut & "FullName"
                    '3
                    Case &H3
                        cmdOut = cmdOut & "FamilyName"
                    '4
                    Case &H4
                        cmdOut = cmdOut & "Weight"
                    '5
                    Case &H5
                        cmdOut = cmdOut & "FontBBox"
                    '6
                    Case &H6
                        cmdOut = cmdOut & "BlueValues"
                    '7
                    Case &H7
                        cmdOut = cmdOut & "OtherBlues"
                    '8
                    Case &H8
                        cmdOut = cmdOut & "FamilyBlues"
                    '9
                    Case &H9
                        cmdOut = cmdOut & "FamilyOtherBlues"
                    '10
                    Case &HA
                        cmdOut = cmdOut & "StdHW"
                    '11
                    Case &HB
                        cmdOut = cmdOut & "StdVW"
                    '12
                    Case &HC        ' 12 dec'ESCAPE - check the next byte for commands
                        ' As in the CharString decoder, the escape's second byte selects the key,
                        ' and the two-byte code is consumed as one unit further down.
                        nextByte = inpBytes(byteIdx + 1)
                        If (nextByte = 0) Then '0
                            cmdOut = cmdOut & "Copyright"
                        End If
                        If (nextByte = 1) Then '1
                            cmdOut = cmdOut & "isFixedPitch"
                        End If
                        If (nextByte = 2) Then '2
                            cmdOut = cmdOut & "ItalicAngle"
                        End If
                        If (nextByte = 3) Then '3
                            cmdOut = cmdOut & "UnderlinePosition"
                        End If
                        If (nextByte = 4) Then '4
                            cmdOut = cmdOut & "UnderlineThickness"
                        End If
                        If (nextByte = 5) Then '5
                            cmdOut = cmdOut & "PaintType"
                        End If
                        If (nextByte = 6) Then '6
                            cmdOut = cmdOut & "CharstringType"
                        End If
                        If (nextByte = 7) Then '7
                            cmdOut = cmdOut & "FontMatrix"
                        End If
                        If (nextByte = 8) Then '8
                            cmdOut = cmdOut & "StrokeWidth"
                        End If
                        If (nextByte = 9) Then '9
                            cmdOut = cmdOut & "BlueScale"
                        End If
                        If (nextByte = 10) Then '10
                            cmdOut = cmdOut & "BlueShift"
                        End If
                        If (nextByte = 11) Then '11
                            cmdOut = cmdOut & "BlueFuzz"
                        End If
                        If (nextByte = 12) Then '12
                            cmdOut = cmdOut & "StemSnapH"
                        End If
                        If (nextByte = 13) Then '13
                            cmdOut = cmdOut & "StemSnapV"
                        End If
                        If (nextByte = 14) Then '14
                            cmdOut = cmdOut & "ForceBold"
                        End If
                        If (nextByte = 15) Then '15
                            cmdOut = cmdOut & "-Reserved-"
                        End If
                        If (nextByte = 16) Then '16
                            cmdOut = cmdOut & "-Reserved-"
                        End If
                        If (nextByte = 17) Then '17
                            cmdOut = cmdOut & "LanguageGroup"
                        End If
                        If (nextByte = 18) Then '18
                            cmdOut = cmdOut & "ExpansionFactor"
                        End If
                        If (nextByte = 19) Then '19
                            cmdOut = cmdOut & "initialRandomSeed"
                        End If
                        If (nextByte = 20) Then '20
                            cmdOut = cmdOut & "SyntheticBase"
                        End If
                        If (nextByte = 21) Then '21
                            cmdOut = cmdOut & "PostScript"
                        End If
                        If (nextByte = 22) Then '22
                            cmdOut = cmdOut & "BaseFontName"
                        End If
                        If (nextByte = 23) Then '23
                            cmdOut = cmdOut & "BaseFontBlend"
                        End If
                        If (nextByte = 24) Then '24
                            cmdOut = cmdOut & "-Reserved-"
                        End If
                        If (nextByte = 25) Then '25
                            cmdOut = cmdOut & "-Reserved-"
                        End If
                        If (nextByte = 26) Then '26
                            cmdOut = cmdOut & "-Reserved-"
                        End If
                        If (nextByte = 27) Then '27
                            cmdOut = cmdOut & "-Reserved-"
                        End If
                        If (nextByte = 28) Then '28
                            cmdOut = cmdOut & "-Reserved-"
                        End If
                        If (nextByte = 29) Then '29
                            cmdOut = cmdOut & "-Reserved-"
                        End If
                        If (nextByte = 30) Then '30
                            cmdOut = cmdOut & "ROS"
                        End If
                        If (nextByte = 31) Then '31
                            cmdOut = cmdOut & "CIDFontVersion"
                        End If
                        If (nextByte = 32) Then '32
                            cmdOut = cmdOut & "CIDFontRevision"
                        End If
                        If (nextByte = 33) Then '33
                            cmdOut = cmdOut & "CIDFontType"
                        End If
                        If (nextByte = 34) Then '34
                            cmdOut = cmdOut & "CIDCount"
                        End If
                        If (nextByte = 35) Then '35
                            cmdOut = cmdOut & "UIDBase"
                        End If
                        If (nextByte = 36) Then '36
                            cmdOut = cmdOut & "FDArray"
                        End If
                        If (nextByte = 37) Then '37
                            cmdOut = cmdOut & "FDSelect"
                        End If
                        If (nextByte = 38) Then '38
                            cmdOut = cmdOut & "FontName"
                        End If
                        ' The sub-key byte is skipped so it is not decoded again as a key or
                        ' number.
                        byteIdx = byteIdx + 1

                    '13
                    Case &HD
                        ' Codes 13 through 21 are single-byte keys with no operands consumed here;
                        ' their values were already emitted as the preceding numbers.
                        cmdOut = cmdOut & "UniqueID"
                    '14
                    Case &HE
                        cmdOut = cmdOut & "XUID"
                    '15
                    Case &HF
                        cmdOut = cmdOut & "charset"
                    '16
                    Case &H10
                        cmdOut = cmdOut & "Encoding"
                    '17
                    Case &H11
                        cmdOut = cmdOut & "CharStrings"
                    '18
                    Case &H12
                        cmdOut = cmdOut & "Private"
                    '19
                    Case &H13
                        cmdOut = cmdOut & "Subrs"
                    '20
                    Case &H14
                        cmdOut = cmdOut & "defaultWidthX"
                    '21
                    Case &H15
                        cmdOut = cmdOut & "nominalWidthX"
                    '22
                    Case &H16
                        cmdOut = cmdOut & "-Reserved-"
                    '23
                    Case &H17
                        cmdOut = cmdOut & "-Reserved-"
                    '24
                    Case &H18
                        cmdOut = cmdOut & "-Reserved-"
                    '25
                    Case &H19
                        cmdOut = cmdOut & "-Reserved-"
                    '26
                    Case &H1A
                        cmdOut = cmdOut & "-Reserved-"
                    '27
                    Case &H1B
                        cmdOut = cmdOut & "-Reserved-"
                    '31
                    Case &H1F
                        cmdOut = cmdOut & "-Reserved-"
                End Select

            Else
                '// Number ranges:
                '// 1-byte number range   = 32 to 246 dec (value - 139)
                '// 2-byte integer range = 247 to 250 dec, (b0 - 247) * 256 + b1 + 108
                '// 2-byte negative integer range = 251 to 254 dec, -(b0 - 251) * 256 - b1 - 108
                '// 28 = 2-byte integer, 29 = 3-byte integer
                '// 5-byte Number range = first byte is FF and the next 4 bytes are the 32 bit integer val
                If (newByte >= &H20 And newByte <= &HF6) Then
                    '///  32 to 246

                    cmdOut = cmdOut & (newByte - 139)
                    byteIdx = byteIdx + 0

                End If
                If (newByte >= &HF7 And newByte <= &HFA) Then
                    '// 2-byte integer range
                    nextByte = inpBytes(byteIdx + 1)
                    cmdOut = cmdOut & ((newByte - &HF7) * 256) + nextByte + 108
                    byteIdx = byteIdx + 1

                End If
                If (newByte >= &HFB And newByte <= &HFE) Then
                    '// 2-byte negative integer range
                    nextByte = inpBytes(byteIdx + 1)
                    cmdOut = cmdOut & (0 - ((newByte - &HFB) * 256) - nextByte - 108)
                    byteIdx = byteIdx + 1

                End If
                ' Prefix 28 takes the next two bytes, high first, as a signed 16-bit value: 1C FF
                ' 38 gives -200.
                If (newByte = &H1C) Then
                    '// 2-byte integer value
                    nextByte = inpBytes(byteIdx + 1)
                    byte3rd = inpBytes(byteIdx + 2)
                    ' The two bytes are placed as ByteMidL and ByteLow with a 16-bit sign width,
                    ' so only bit 15 decides the sign.
                    cmdOut = cmdOut & PFA_4BytesToLONG(0, 0, CByte(nextByte), CByte(byte3rd), 16, False)
                    byteIdx = byteIdx + 2

                End If
                If (newByte = &H1D) Then
                    '// 3-byte integer value
                    nextByte = inpBytes(byteIdx + 1)
                    byte3rd = inpBytes(byteIdx + 2)
                    byte4th = inpBytes(byteIdx + 3)
                    ' Prefix 29 here takes the next three bytes, high first, with a 24-bit sign
                    ' width: 1D 00 01 00 gives 256.
                    cmdOut = cmdOut & PFA_4BytesToLONG(0, CByte(nextByte), CByte(byte3rd), CByte(byte4th), 24, False)
                    byteIdx = byteIdx + 3

                End If
                If (newByte = &HFF) Then
                    '// 32-bit standard integer range
                    cmdOut = cmdOut & (PFA_4BytesToLONG(inpBytes(byteIdx + 1), inpBytes(byteIdx + 2), inpBytes(byteIdx + 3), _
                                                        inpBytes(byteIdx + 4), 31, False))
                    ' The 0xFF form consumes four more bytes, read high byte first.
                    byteIdx = byteIdx + 4

                End If
            End If
            ' Each token is followed by a space, as in the CharString decoder.
            cmdOut = cmdOut & " "
        Next byteIdx

        Return cmdOut

    End Function

    ''' <summary>
    ''' Reads the first three PFB segments in sequence and joins their data, without the 6-byte
    ''' headers, into one array. The three data lengths are returned separately, which is the
    ''' Length1/Length2/Length3 split a PDF embedded Type 1 font program needs.
    ''' </summary>
    Public Function PFBfile_GetPDFont(ByVal pfbStream As System.IO.Stream, ByRef retPFAfont() As Byte, _
                                    ByRef retLen1 As Integer, ByRef retLen2 As Integer, ByRef retLen3 As Integer) As Boolean

        '// Purpose: Reform a PFA Type 1 font from a PFB Type font
        '// This function is used to simplify supplying and embedding a typeface
        '//  into a PDF font resource.

        PFBfile_GetPDFont = False

        ' pfbPos always points at the next segment's 6-byte header. Each PFB_GetSectionInfo call
        ' reports header plus data length, so adding it lands on the next header.
        Dim pfbPos As Long = 0
        Dim n_sectionLen As Integer
        Dim n_sectionType As Integer

        '// Get the three sector sizes from PFB file
        Dim psSect1Byt(0) As Byte
        pfbStream.Position = pfbPos
        ' Any segment that fails its header or bounds check ends the function with False, and
        ' retPFAfont is left as the caller passed it.
        If Not PFB_GetSectionInfo(pfbStream, pfbPos, n_sectionLen, n_sectionType, psSect1Byt) Then Exit Function
        ' The PDF lengths count segment data only. Example: a segment reported as 5006 bytes
        ' contributes 5000 here, and the next header is read at 5006.
        retLen1 = psSect1Byt.Length
        pfbPos = pfbPos + n_sectionLen

        Dim psSect2Byt(0) As Byte
        pfbStream.Position = pfbPos
        If Not PFB_GetSectionInfo(pfbStream, pfbPos, n_sectionLen, n_sectionType, psSect2Byt) Then Exit Function
        retLen2 = psSect2Byt.Length
        pfbPos = pfbPos + n_sectionLen

        Dim psSect3Byt(0) As Byte
        pfbStream.Position = pfbPos
        If Not PFB_GetSectionInfo(pfbStream, pfbPos, n_sectionLen, n_sectionType, psSect3Byt) Then Exit Function
        retLen3 = psSect3Byt.Length

        '// Create a PFA font Byte array from the PFB section data
        ReDim retPFAfont((retLen1 + retLen2 + retLen3) - 1)
        ' The three pieces are packed back to back: segment 2 starts at retLen1 and segment 3 at
        ' retLen1 + retLen2.
        Array.Copy(psSect1Byt, 0, retPFAfont, 0, psSect1Byt.Length)
        Array.Copy(psSect2Byt, 0, retPFAfont, retLen1, psSect2Byt.Length)
        Array.Copy(psSect3Byt, 0, retPFAfont, retLen1 + retLen2, psSect3Byt.Length)

        ' Segment types are not checked here; any three well-formed segments are accepted in file
        ' order.
        PFBfile_GetPDFont = True   '// Type 1 font is supported 

    End Function

    '----------------------------------------------------------------------
    '============== PFB File (Type 1 Font Metrics) Processing ==============
    '----------------------------------------------------------------------

    Public Function PFB_GetSectionInfo(ByVal pfbStream As System.IO.Stream, ByVal sectionOffset As Long, _
                                        ByRef retSectionLen As Integer, ByRef retSectionType As Integer, _
                                        ByRef retSectionData() As Byte) As Boolean

        '// Purpose: Get length and data of a PFB section
        ' True=if success

        Dim pfbHeader(5) As Byte
        ' Stream.Read's return value is kept but not compared. A short read leaves unread header
        ' bytes at zero, and a zero first byte fails the marker test below.
        Dim bytesTransfered As Integer

        '// Got to section passed in
        pfbStream.Position = sectionOffset
        '// Read 6 bytes starting Here In pfbStream
        bytesTransfered = pfbStream.Read(pfbHeader, 0, pfbHeader.Length)

        '// Make sure this is a ASCII or Binary segment
        If (pfbHeader(0) <> &H80) Then        '   128
            ' Every PFB segment header begins with 0x80. Any other byte means sectionOffset is not
            ' at a segment boundary.
            Return (False)
        End If

        ' The type byte is returned as read (1 for ASCII, 2 for binary, 3 for end of file in the
        ' PFB format); nothing here rejects other values.
        retSectionType = pfbHeader(1)

        '// Get the length of this section
        Dim sectionLen As Integer = PFA_4BytesToLONG(pfbHeader(5), pfbHeader(4), pfbHeader(3), pfbHeader(2), 0, False)

        '// The section data must lie within the stream
        Dim availableLen As Long = Math.Max(0L, pfbStream.Length - (sectionOffset + 6))
        ' The declared length must fit between the end of the 6-byte header and the end of the
        ' stream. A negative or oversized length fails before any array is allocated.
        If ((sectionLen < 0) OrElse (sectionLen > availableLen)) Then
            Return (False)
        End If
        retSectionLen = sectionLen

        ' A zero-length segment, such as an end-of-file marker, produces an empty array (0 To -1)
        ' rather than an error.
        ReDim retSectionData(0 To retSectionLen - 1)
        pfbStream.Position = sectionOffset + 6
        bytesTransfered = pfbStream.Read(retSectionData, 0, retSectionData.Length)
        ' The returned length includes the 6-byte header so callers can add it directly to the
        ' offset to reach the next segment.
        retSectionLen = retSectionLen + 6

        Return True

    End Function

    '----------------------------------------------------------------------

    Public Function PFB_GetValueFromLine(ByVal lineStr As String, ByVal valName As String, ByRef retVal As String) As Boolean

        '// Purpose: Parse out the value in brackets of a PFB text line holding the value name.
        '//  Return - True=if success

        retVal = ""

        Dim n_iNameInStr As Integer
        Dim n_iValFrom As Integer
        Dim n_iValTo As Integer

        '// Make sure the line contains the value name
        n_iNameInStr = InStr(1, lineStr, valName, CompareMethod.Text)
        ' The name is matched case-insensitively anywhere in the line, not only at its start.
        If (n_iNameInStr = 0) Then
            Return False
        End If

        ' The opening parenthesis is searched from the name's position, so a parenthesis earlier
        ' on the line is ignored. The closing one must follow the opening one.
        n_iValFrom = InStr(n_iNameInStr, lineStr, "(")
        n_iValTo = InStr(n_iValFrom + 1, lineStr, ")")
        ' If there is no opening parenthesis, n_iValFrom is 0 and the closing search runs from
        ' position 1. The check still rejects the line because n_iValFrom is 0.
        If ((n_iValFrom = 0) OrElse (n_iValTo = 0)) Then
            Return False
        End If

        ' Example: "/FullName (Sample Bold) readonly def" yields Sample Bold. Nested parentheses
        ' are not handled; the first closing one ends the value.
        retVal = Mid(lineStr, n_iValFrom + 1, (n_iValTo - n_iValFrom) - 1)

        Return True

    End Function

    '----------------------------------------------------------------------

    Public Function PFBfile_GetFontName(ByVal pfbInputStream As System.IO.Stream, ByRef retFullName As String, _
                                         ByRef retFamilyName As String, ByRef retFontName As String) As Boolean

        '// Purpose: Read a PFB stream to retrieve the FullName, FamilyName and FontName values for a typeface.

        retFullName = ""
        retFamilyName = ""
        retFontName = ""

        Dim funcRetValue As Boolean = True

        '// Basically we will read 1 line of text
        '// Checking for pfb file sections and EndOfFile condition
        Dim n_LEN_BUFF As Integer = 50 * 200
        ' The chunk buffer holds 10001 bytes. Each iteration reads one chunk from the current line
        ' start and keeps only the first line, so lines longer than the chunk are cut off.
        Dim pfbByteArr(n_LEN_BUFF) As Byte
        Dim pfbByteStr As String = ""
        Dim pfbByteStrPos As Integer = 0
        Dim byteIdx As Integer = 0
        Dim wps_NextBytePosition As Long = 0
        Dim pfbChar As String = ""

        '// Goto first text line
        Dim currentLine As String
        Dim iNameInStr As Integer

        ' The scan covers the whole stream, including the 6-byte segment headers and the binary
        ' segment. Binary bytes are split wherever 0x0A or 0x0D happens to occur.
        Do While (True)
            ' The loop ends when the next line start is past the last byte; running out of stream
            ' before all three names are found leads to the False return below.
            If (wps_NextBytePosition > pfbInputStream.Length - 1) Then : Exit Do
            End If

            ' Each iteration seeks to an absolute position, so the stream's position after the
            ' previous read does not matter.
            pfbInputStream.Position = wps_NextBytePosition
            ' Near the end, the buffer is resized to the bytes that remain, so the chunk string is
            ' not padded with bytes from an earlier read.
            If (pfbByteArr.Length > (pfbInputStream.Length - wps_NextBytePosition)) Then
                ReDim pfbByteArr((CInt(pfbInputStream.Length - wps_NextBytePosition)))
            End If
            pfbInputStream.Read(pfbByteArr, 0, pfbByteArr.Length)
            ' The chunk is decoded as a whole; the line is then cut out of the resulting string.
            pfbByteStr = ArrayB_GetString(pfbByteArr, 0, pfbByteArr.Length)

            '// Find the Carriage Return = EndOfLine value
            Dim lfPosition As Integer = InStr(1, pfbByteStr, vbLf, CompareMethod.Binary)
            Dim crPosition As Integer = InStr(1, pfbByteStr, vbCr, CompareMethod.Binary)
            ' The earlier of CR and LF ends the line, so CR-only, LF-only and CRLF text all split.
            ' With CRLF, the LF becomes its own empty line on the next pass.
            If (((crPosition > 0) And (crPosition < lfPosition)) Or ((crPosition > 0) And (lfPosition = 0))) Then
                lfPosition = crPosition
            End If
            ' A chunk with no terminator is treated as one line of the chunk's full length.
            ' lfPosition is also the step to the next line start.
            If (lfPosition = 0) Then
                lfPosition = pfbByteStr.Length
            Else : pfbChar = Mid(pfbByteStr, lfPosition, 1)
            End If

            ' The line excludes its terminator. Because matching below is by substring, a line
            ' that starts with the PFB header bytes still matches.
            currentLine = Left$(pfbByteStr, lfPosition - 1)

            '// Now look For the Matching text lines
            iNameInStr = InStr(1, currentLine, "/FullName", CompareMethod.Text)
            ' Each of the three keys is checked on every line, and a later match overwrites an
            ' earlier value.
            If (iNameInStr <> 0) Then
                PFB_GetValueFromLine(currentLine, "/FullName", retFullName)
            End If

            iNameInStr = InStr(1, currentLine, "/FamilyName", CompareMethod.Text)
            If (iNameInStr <> 0) Then
                PFB_GetValueFromLine(currentLine, "/FamilyName", retFamilyName)
            End If

            iNameInStr = InStr(1, currentLine, "/FontName", CompareMethod.Text)
            ' "/FontName" is tested separately from "/FullName" and "/FamilyName", and none of the
            ' three strings is a substring of another, so each line sets at most the values it
            ' actually names.
            If (iNameInStr <> 0) Then
                ' FontName usually carries a literal name rather than a parenthesized string, so a
                ' failed parenthesis parse falls back to the token after the key.
                If Not PFB_GetValueFromLine(currentLine, "/FontName", retFontName) Then
                    ' The fallback takes the text after the 9 characters of "/FontName".
                    ' "/FontName /Sample-Bold def" gives the token /Sample-Bold, and the slash is
                    ' stripped below.
                    Dim nameParts() As String = Split(Trim$(Mid(currentLine, iNameInStr + 9)), " ")
                    If (Left$(nameParts(0), 1) = "/") Then retFontName = Mid$(nameParts(0), 2)
                End If
            End If

            '// Make sure we have done all three
            If ((retFullName <> "") AndAlso (retFamilyName <> "") AndAlso (retFontName <> "")) Then
                ' The scan stops as soon as all three values are non-empty. If one is never found,
                ' the function returns False but keeps whatever values it did find in the outputs.
                Return True     'exit
            End If

            '// Get the next string containing EOL and Data
            wps_NextBytePosition = wps_NextBytePosition + lfPosition

        Loop

        ' Reached only when the stream ends before all three names were found.
        Return False

    End Function

    '----------------------------------------------------------------------

    Public Function PFBfile_ChangeFontName(ByVal pfbInputStream As System.IO.Stream, _
                                           ByVal pfbOutputStream As System.IO.Stream, _
                                            ByVal newFullName As String, _
                                            ByVal newFamilyName As String, _
                                            ByVal newFontName As String) As Boolean

        '// Purpose: Read a PFB stream to change the FullName, FamilyName and FontName values for a typeface.

        Dim funcRetValue As Boolean = True

        '// Basically we will read 1 line of text
        '// Checking for pfb file sections and EndOfFile condition
        Dim n_LEN_BUFF As Integer = 50 * 200
        ' The input is processed line by line, exactly as in PFBfile_GetFontName, but every line,
        ' changed or not, is copied to the output stream.
        Dim pfbByteArr(n_LEN_BUFF) As Byte
        Dim pfbByteStr As String = ""
        Dim pfbByteStrPos As Integer = 0
        Dim byteIdx As Integer = 0
        Dim wps_NextBytePosition As Long = 0
        Dim pfbChar As String = ""

        '// Goto first text line
        pfbOutputStream.Position = 0
        Dim currentLine As String
        Dim iNameInStr As Integer
        Dim lineLen As Integer
        Dim n_Idx1 As Integer = 0
        Dim newPfbOutStreamlen As Integer = 0
        ' Output bytes are counted from the start of the stream until the line containing
        ' currentfile eexec. That count becomes the new length of the first PFB segment.
        Dim newAddEraseText As Boolean = True      ' count the bytes of the ASCII section
        Dim newPfbTextLine(0) As Byte

        ' Each pass writes one line plus its terminator, so the output grows by the same number of
        ' bytes the input advances, except on lines that were replaced.
        Do While (True)
            If (wps_NextBytePosition > pfbInputStream.Length - 1) Then : Exit Do
            End If

            pfbInputStream.Position = wps_NextBytePosition
            If (pfbByteArr.Length > (pfbInputStream.Length - wps_NextBytePosition)) Then
                ReDim pfbByteArr((CInt(pfbInputStream.Length - wps_NextBytePosition)))
            End If
            pfbInputStream.Read(pfbByteArr, 0, pfbByteArr.Length)
            pfbByteStr = ArrayB_GetString(pfbByteArr, 0, pfbByteArr.Length)

            '// Find the Carriage Return = EndOfLine value
            Dim lfPosition As Integer = InStr(1, pfbByteStr, vbLf, CompareMethod.Binary)
            Dim crPosition As Integer = InStr(1, pfbByteStr, vbCr, CompareMethod.Binary)
            If (((crPosition > 0) And (crPosition < lfPosition)) Or ((crPosition > 0) And (lfPosition = 0))) Then
                lfPosition = crPosition
            End If
            If (lfPosition = 0) Then
                lfPosition = pfbByteStr.Length
            Else : pfbChar = Mid(pfbByteStr, lfPosition, 1)
            End If

            currentLine = Left$(pfbByteStr, lfPosition - 1)

            '// Now look For the Matching text lines
            iNameInStr = InStr(1, currentLine, "/FullName", CompareMethod.Text)
            ' A matching line is replaced whole, so anything else on it, including PFB header
            ' bytes on the first line, is not copied.
            If (iNameInStr <> 0) Then
                ' Example: with newFullName Sample Bold, the line becomes "/FullName (Sample Bold)
                ' readonly def".
                currentLine = "/FullName" & " (" & newFullName _
                                            & ") readonly def"
            End If

            iNameInStr = InStr(1, currentLine, "/FamilyName", CompareMethod.Text)
            If (iNameInStr <> 0) Then
                currentLine = "/FamilyName" & " (" & newFamilyName _
                                            & ") readonly def"
            End If

            iNameInStr = InStr(1, currentLine, "/FontName", CompareMethod.Text)
            ' FontName is written as a literal name, for example "/FontName /Sample-Bold def", the
            ' form PFBfile_GetFontName's fallback reads back.
            If (iNameInStr <> 0) Then
                ' The new font name must not contain spaces, since the PostScript name token ends
                ' at the first space.
                currentLine = "/FontName" & " /" & newFontName _
                                            & " def"
            End If

            '// Write the current Line to the new Stream
            ReDim newPfbTextLine(Len(currentLine))
            ' The line's own terminator character, CR or LF, is put back so line breaks are
            ' preserved. With CRLF, the LF comes through as the next, empty line.
            currentLine = currentLine & pfbChar
            lineLen = Len(currentLine)
            ' The byte array was sized Len + 1 before the terminator was appended, so it fits the
            ' line plus terminator exactly. Asc gives one code-page byte per character.
            For n_Idx1 = 1 To lineLen
                newPfbTextLine(n_Idx1 - 1) = Asc(Mid$(currentLine, n_Idx1, 1))
            Next n_Idx1
            ' The output is written sequentially from position 0; the segment-length field at
            ' offset 2 is patched afterwards.
            pfbOutputStream.Write(newPfbTextLine, 0, newPfbTextLine.Length)
            If (newAddEraseText = True) Then
                ' Only lines up to and including the eexec line are counted toward the ASCII
                ' segment length.
                newPfbOutStreamlen = newPfbOutStreamlen + newPfbTextLine.Length
            End If

            ' The first line containing currentfile eexec ends the ASCII segment. The flag is
            ' cleared below so later lines are not counted.
            If (InStr(1, currentLine, "currentfile eexec", CompareMethod.Text) <> 0) Then
                If (newAddEraseText = True) Then
                    ' When the 0x80 0x02 binary-segment header falls on that same line, only the
                    ' bytes before it belong to the ASCII segment. Example: a marker at character
                    ' 20 leaves 19 bytes of this line counted.
                    n_Idx1 = InStr(1, currentLine, Chr(&H80) & Chr(2), CompareMethod.Binary)
                    If (n_Idx1 <> 0) Then
                        ' The whole line was counted above, so it is taken back out and only the
                        ' part before the marker is added.
                        newPfbOutStreamlen = newPfbOutStreamlen - newPfbTextLine.Length + (n_Idx1 - 1)
                    End If
                End If
                ' Counting stops here for good, even if the phrase appears again later.
                newAddEraseText = False
            End If

            ' The input advances by the original line length, not the rewritten one.
            wps_NextBytePosition = wps_NextBytePosition + lfPosition

        Loop

        '// Update the size field of the PFB file
        newPfbOutStreamlen = newPfbOutStreamlen - 6     ' Remove the PFB section header from the total byte count
        ' The count included the 6 header bytes copied through at the start of the stream. Those
        ' are subtracted, and the result goes into bytes 2..5, the first segment's length field.
        pfbOutputStream.Position = 2
        ReDim newPfbTextLine(3)
        ' The length is written little-endian, highest index as ByteHigh, to match how
        ' PFB_GetSectionInfo reads it.
        PFA_4BytesFromLONG(newPfbOutStreamlen, newPfbTextLine(3), newPfbTextLine(2), newPfbTextLine(1), newPfbTextLine(0))
        pfbOutputStream.Write(newPfbTextLine, 0, 4)

        Return funcRetValue

    End Function

    '----------------------------------------------------------------------
    '=============== PFA File (Decrypted Metrics) Processing ===============
    '----------------------------------------------------------------------

    Public Function PFAfile_GetPDFfont(ByVal pfaStream As System.IO.Stream, ByRef retPFAfont() As Byte, _
                                        ByRef retLen1 As Integer, ByRef retLen2 As Integer, ByRef retLen3 As Integer) As Boolean

        '// Purpose: Converts a PFA font stream into a Byte array for the length1, length2 and length3
        '// Note: Use this procedure to Read Decrypted Info from a PFA font file and return Length1, Length2,
        '//  Length3 offsets for PDF font Embedding.

        Dim byteLeng As Integer
        Dim bytesTransfered As Integer
        ' The whole stream is read into one array, so the PFA text is split in memory rather than
        ' line by line.
        Dim pfaByteArr(0 To CInt(pfaStream.Length - 1)) As Byte
        Dim pfaByteStr As String
        Dim pfaChars As String

        pfaStream.Position = 0
        pfaStream.Read(pfaByteArr, 0, pfaByteArr.Length())
        ' Positions below are 1-based string positions from InStr and Mid.
        pfaByteStr = ArrayB_GetString(pfaByteArr, 0, pfaByteArr.Length)

        '// Find address of section for chars.
        Dim pfaInitPos As Integer = 1
        ' Section 1 runs from the start through the character right after the first "eexec". If
        ' eexec sits at position 100, pfaChars1Pos is 105 and section 1 is 105 characters.
        Dim pfaChars1Pos As Integer = InStr(1, pfaByteStr, "eexec", CompareMethod.Binary) + 5
        ' This assignment is repeated below with the same values, after the section-2 search.
        Dim pfaChars1 As String = Mid(pfaByteStr, pfaInitPos, (pfaChars1Pos - pfaInitPos) + 1)

        Dim pfaChars2Pos As Integer = pfaChars1Pos + 1
        Dim pfaChars2 As String
        Dim endWriteSection2Pos As Integer = 0
        Dim startWriteSection3Pos As Integer = 0

        '// EXEC section2 has 512 0's minimum at end of section before word "cleartomark"
        Dim cleartomarkIdx As Integer = InStrRev(pfaByteStr, "cleartomark", -1, CompareMethod.Binary)
        ' With no cleartomark, section 2 extends to the end of the text.
        If (cleartomarkIdx = 0) Then
            endWriteSection2Pos = Len(pfaByteStr)
        Else
            Dim zeroIdx As Integer
            Dim zeroIdxChar As String
            Dim zeroCount As Integer
            ' Walking back from just before cleartomark, every '0' character is counted.
            ' Characters that are not '0' do not reset the count, so zeros on separate lines add
            ' up.
            For zeroIdx = cleartomarkIdx - 1 To pfaChars1Pos Step -1
                zeroIdxChar = Mid(pfaByteStr, zeroIdx, 1)
                If (zeroIdxChar = "0") Then
                    zeroCount = zeroCount + 1
                Else
                    If ((zeroIdxChar = vbCr) OrElse (zeroIdxChar = vbLf)) Then
                        ' The first non-'0' character met after at least 512 zeros have been
                        ' counted ends section 2, and that character is included in it.
                        If (zeroCount >= 512) Then
                            endWriteSection2Pos = zeroIdx
                            startWriteSection3Pos = zeroIdx + 1
                            Exit For        '//-------------------------->
                        End If
                    Else
                        If (zeroCount >= 512) Then
                            endWriteSection2Pos = zeroIdx
                            startWriteSection3Pos = zeroIdx + 1
                            Exit For        '//-------------------------->
                        End If
                    End If
                End If
            Next zeroIdx
        End If

        pfaChars1 = Mid(pfaByteStr, pfaInitPos, (pfaChars1Pos - pfaInitPos) + 1)
        ' Section 2 starts one character after section 1 and runs through endWriteSection2Pos
        ' inclusive. The zeros and cleartomark after it are left out.
        pfaChars2 = Mid(pfaByteStr, pfaChars2Pos, (endWriteSection2Pos - pfaChars2Pos) + 1)
        pfaChars = pfaChars1 & pfaChars2

        Dim newRetPFAfont As System.Text.StringBuilder = New System.Text.StringBuilder(pfaChars)
        modFileAPI.ArrayB_FromStringBuilder(newRetPFAfont, retPFAfont, 0)

        ' These lengths are character counts, and they equal byte counts only when each character
        ' came from one byte.
        retLen1 = (pfaChars1Pos - pfaInitPos) + 1
        retLen2 = (endWriteSection2Pos - pfaChars2Pos) + 1
        ' The zero-and-cleartomark trailer is not part of the returned bytes, so the third length
        ' is 0.
        retLen3 = 0     ' Leave off the Type 1 End of file marker

        Return True

    End Function

    '----------------------------------------------------------------------

    Public Function PFBfile_GetDecryptedInfo(ByVal pfbStream As System.IO.Stream, _
                                        ByRef pfaFontName As String, _
                                        ByRef pfaBBox() As Integer, _
                                        ByRef pfaCharNames() As String, _
                                        ByRef pfaCharWidths() As Integer, _
                                        ByRef pfaCharCount As Integer, _
                                        ByRef pfaULpos As Integer, _
                                        ByRef pfaULthickness As Integer, _
                                        ByRef pfaWeight As String, _
                                        ByRef pfaItalicAngle As Double, _
                                        ByRef pfaIsFixedPitch As Boolean, _
                                        ByRef pfaIsSymbolic As Boolean, _
                                        ByRef pfaFontMatrix() As Double, _
                                        ByVal pfaCharLSBs() As Integer, _
                                        ByRef pfaLowestCharVal As Integer, _
                                        ByRef pfaHighestCharVal As Integer, _
                                        ByRef pfaSpaceCharVal As Integer, _
                                        ByRef pfaFlags As Integer) As Boolean

        '// Purpose: Extracts Typeface Information from a PFB Type 1 font file

        Dim byteStream As New System.IO.MemoryStream
        ' The PFB is converted into an in-memory PFA with the eexec section decrypted and the
        ' CharStrings decoded to text, which the PFA parser can then read line by line.
        PFBfile_GetDecryptedInfo = PFBfile_ConvertToPFAfile(pfbStream, byteStream, True)
        If (PFBfile_GetDecryptedInfo) Then
            ' No rewind is needed, because PFAfile_GetDecryptedInfo seeks to absolute positions
            ' starting from 0.
            PFBfile_GetDecryptedInfo = PFAfile_GetDecryptedInfo(byteStream, pfaFontName, pfaBBox, pfaCharNames, pfaCharWidths, _
                            pfaCharCount, pfaULpos, pfaULthickness, pfaWeight, pfaItalicAngle, pfaIsFixedPitch, pfaIsSymbolic, _
                            pfaFontMatrix, pfaCharLSBs, pfaLowestCharVal, pfaHighestCharVal, pfaSpaceCharVal, pfaFlags)
        Else
            ' A lowest character value of -1 tells callers such as PFBfile_BuildPFMfile that no
            ' font data was parsed.
            pfaLowestCharVal = -1
        End If
        ' The memory stream exists only for this call and is released here whatever the outcome.
        byteStream.Close()
        byteStream.Dispose()

    End Function

    '----------------------------------------------------------------------

    Public Function PFAfile_GetDecryptedInfo(ByVal pfaStream As System.IO.Stream, _
                                        ByRef pfaFontName As String, _
                                        ByRef pfaBBox() As Integer, _
                                        ByRef pfaCharNames() As String, _
                                        ByRef pfaCharWidths() As Integer, _
                                        ByRef pfaCharCount As Integer, _
                                        ByRef pfaULpos As Integer, _
                                        ByRef pfaULthickness As Integer, _
                                        ByRef pfaWeight As String, _
                                        ByRef pfaItalicAngle As Double, _
                                        ByRef pfaIsFixedPitch As Boolean, _
                                        ByRef pfaIsSymbolic As Boolean, _
                                        ByRef pfaFontMatrix() As Double, _
                                        ByVal pfaCharLSBs() As Integer, _
                                        ByRef pfaLowestCharVal As Integer, _
                                        ByRef pfaHighestCharVal As Integer, _
                                        ByRef pfaSpaceCharVal As Integer, _
                                        ByRef pfaFlags As Integer) As Boolean


        '// Purpose: extracts Type1 Char Codes and Widths from decrypted PFA font info

        Dim byteLeng As Integer
        Dim bytesTransfered As Integer

        '// AFM Font Info Values
        ReDim pfaBBox(3)
        ' All outputs are reset first, so values left from an earlier font never survive into this
        ' result. The bounding box always has 4 slots and the matrix 6.
        ReDim pfaFontMatrix(0 To 5)
        pfaCharCount = 0
        ReDim pfaCharWidths(0)
        ReDim pfaCharNames(0)
        ReDim pfaCharLSBs(0)
        pfaFontName = ""
        pfaULpos = 0
        pfaULthickness = 0
        pfaWeight = ""
        pfaItalicAngle = 0.0
        pfaIsFixedPitch = False
        pfaIsSymbolic = False

        ' Each pass reads up to 10001 bytes from the current line start and keeps only the first
        ' line, so lines longer than that are cut off.
        Dim pfaByteArr(0 To 10000) As Byte
        Dim pfaByteStr As String = ""
        Dim pfaByteStrPos As Integer = 0
        Dim byteIdx As Integer = 0
        Dim wps_NextBytePosition As Long = 0
        Dim pfbChar As String = ""
        Dim pfaChars As String = ""
        Dim pfaCharNames1(0) As String
        Dim pfaCharsFound As Boolean = False
        Dim encodingFound As Boolean = False
        Dim encoding_ArrSize As Integer = -1
        Dim arrPosStart As Integer = 0
        Dim byteStr As Integer
        Dim y As Integer
        Dim numChars As Integer

        wps_NextBytePosition = 0
        ' This uses the same line stepping as PFBfile_GetFontName, but every key below is checked
        ' on every line, and several modes persist across lines.
        Do While (True)
            If (wps_NextBytePosition > pfaStream.Length - 1) Then : Exit Do
            End If

            pfaStream.Position = wps_NextBytePosition

            ' The buffer is not resized near the end. A short read leaves bytes from the previous
            ' chunk after the new data, and only the text before the first terminator is used.
            pfaStream.Read(pfaByteArr, 0, pfaByteArr.Length)
            pfaByteStr = ArrayB_GetString(pfaByteArr, 0, pfaByteArr.Length)

            '// Find the Carriage Return = EndOfLine value
            Dim lfPosition As Integer = InStr(1, pfaByteStr, vbLf, CompareMethod.Binary)
            Dim crPosition As Integer = InStr(1, pfaByteStr, vbCr, CompareMethod.Binary)
            ' The earlier of CR and LF ends the line, so CR, LF and CRLF text are all split.
            If (((crPosition > 0) And (crPosition < lfPosition)) Or ((crPosition > 0) And (lfPosition = 0))) Then
                lfPosition = crPosition
            End If
            If (lfPosition = 0) Then
                lfPosition = pfaByteStr.Length
            End If

            ' From here on, pfaByteStr holds just the current line without its terminator.
            pfaByteStr = Left$(pfaByteStr, lfPosition - 1)


            ' Encoding mode starts on the "/Encoding" line and lasts until a line begins with "/".
            ' Only lines that begin with dup in between are parsed.
            If (encodingFound = True) Then
                '// Loading characters
                '// A line with the char code = " dup XXX /charname put "
                If (Left$(pfaByteStr, 1) = "/") Then        '1
                    ' A line starting with "/" ends the encoding list; it is still checked for the
                    ' other keys below.
                    encodingFound = False
                Else
                    ' The dup must be at the very start of the line. Example: "dup 65 /A put"
                    ' stores A at code 65.
                    If (Left$(pfaByteStr, 3) = "dup") Then     '3

                        pfaChars = Trim$(Mid$(pfaByteStr, 4))
                        ' The text after dup is split on single spaces, so element 0 is the code
                        ' and element 1 the glyph name with its slash.
                        pfaCharNames1 = Split(pfaChars, " ")
                        arrPosStart = Val(pfaCharNames1(0))
                        ' The code from the line is used directly as the index, so it must be
                        ' below the count given on the /Encoding line.
                        pfaCharNames(arrPosStart) = Mid$(pfaCharNames1(1), 2)

                        If (pfaCharNames(arrPosStart) = "space") Then
                            ' The code of the glyph named space is remembered for the caller.
                            pfaSpaceCharVal = arrPosStart
                        End If

                    End If

                End If
            End If

            '// Get at "/Encoding XXX def"

            byteIdx = InStr(1, pfaByteStr, "/Encoding", CompareMethod.Text)
            ' Matching is by substring, so any line containing /Encoding, including
            ' /EncodingScheme, restarts encoding mode and resizes the arrays.
            If (byteIdx <> 0) Then
                encodingFound = True
                byteIdx = byteIdx + 9
                pfaChars = Trim$(Mid$(pfaByteStr, byteIdx))
                ' Val reads the leading number and stops at the first non-numeric text. "/Encoding
                ' 256 array" gives 256, and "/Encoding StandardEncoding def" gives 0.
                pfaCharCount = Val(pfaChars)
                ' The three arrays are sized to the count, so codes 0..count-1 are addressable. A
                ' count of 0 gives empty arrays, which the lowest-value check at the end handles.
                ReDim pfaCharWidths(0 To pfaCharCount - 1)
                ReDim pfaCharNames(0 To pfaCharCount - 1)
                ReDim pfaCharLSBs(0 To pfaCharCount - 1)
                encoding_ArrSize = 0
            End If

            byteIdx = InStr(1, pfaByteStr, "/UnderlinePosition", CompareMethod.Text)
            ' The value is the text between the first space after the key and the last space on
            ' the line. "/UnderlinePosition -100 def" gives -100.
            If (byteIdx <> 0) Then
                byteIdx = InStr(byteIdx + 1, pfaByteStr, " ", CompareMethod.Binary)
                pfaChars = Mid$(pfaByteStr, byteIdx + 1)
                byteStr = InStrRev(pfaChars, " ", -1, CompareMethod.Binary)
                If (byteStr > 1) Then : pfaChars = Left$(pfaChars, byteStr - 1)
                End If
                ' Val accepts only the leading number of that text, so a trailing word or bracket
                ' is ignored.
                pfaULpos = Val(pfaChars)
            End If

            byteIdx = InStr(1, pfaByteStr, "/UnderlineThickness", CompareMethod.Text)
            If (byteIdx <> 0) Then
                byteIdx = InStr(byteIdx + 1, pfaByteStr, " ", CompareMethod.Binary)
                pfaChars = Mid$(pfaByteStr, byteIdx + 1)
                byteStr = InStrRev(pfaChars, " ", -1, CompareMethod.Binary)
                If (byteStr > 1) Then : pfaChars = Left$(pfaChars, byteStr - 1)
                End If
                pfaULthickness = Val(pfaChars)
            End If

            byteIdx = InStr(1, pfaByteStr, "/ItalicAngle", CompareMethod.Text)
            If (byteIdx <> 0) Then
                byteIdx = InStr(byteIdx + 1, pfaByteStr, " ", CompareMethod.Binary)
                pfaChars = Mid$(pfaByteStr, byteIdx + 1)
                byteStr = InStrRev(pfaChars, " ", -1, CompareMethod.Binary)
                If (byteStr > 1) Then : pfaChars = Left$(pfaChars, byteStr - 1)
                End If
                ' Val parses with a period as the decimal separator whatever the culture, so
                ' "-12.5" reads as -12.5.
                pfaItalicAngle = Val(pfaChars)
            End If

            byteIdx = InStr(1, pfaByteStr, "/EncodingScheme", CompareMethod.Text)
            If (byteIdx <> 0) Then
                byteIdx = InStr(byteIdx + 1, pfaByteStr, " ", CompareMethod.Binary)
                pfaChars = Mid$(pfaByteStr, byteIdx + 1)
                byteStr = InStrRev(pfaChars, " ", -1, CompareMethod.Binary)
                If (byteStr > 1) Then : pfaChars = Left$(pfaChars, byteStr - 1)
                End If
                ' A FontSpecific encoding scheme marks the font symbolic. Any other scheme name
                ' marks it non-symbolic, and the flags below follow that.
                If (InStr(1, pfaChars, "FontSpecific", CompareMethod.Text) <> 0) Then
                    pfaIsSymbolic = True
                Else : pfaIsSymbolic = False
                End If
            End If

            byteIdx = InStr(1, pfaByteStr, "/isFixedPitch", CompareMethod.Text)
            If (byteIdx <> 0) Then
                byteIdx = InStr(byteIdx + 1, pfaByteStr, " ", CompareMethod.Binary)
                pfaChars = Mid$(pfaByteStr, byteIdx + 1)
                byteStr = InStrRev(pfaChars, " ", -1, CompareMethod.Binary)
                If (byteStr > 1) Then : pfaChars = Left$(pfaChars, byteStr - 1)
                End If
                ' Any value containing true, ignoring case, makes the font fixed-pitch.
                If (InStr(1, pfaChars, "true", CompareMethod.Text) <> 0) Then
                    pfaIsFixedPitch = True
                Else : pfaIsFixedPitch = False
                End If
            End If

            byteIdx = InStr(1, pfaByteStr, "/Weight", CompareMethod.Text)
            ' The weight is the text between the first "(" after the key and the last ")" on the
            ' line. "/Weight (Bold) readonly def" gives Bold.
            If (byteIdx <> 0) Then
                byteIdx = InStr(byteIdx + 1, pfaByteStr, "(", CompareMethod.Binary)
                pfaChars = Mid$(pfaByteStr, byteIdx + 1)
                byteStr = InStrRev(pfaChars, ")", -1, CompareMethod.Binary)
                If (byteStr > 1) Then : pfaChars = Left$(pfaChars, byteStr - 1)
                End If
                pfaWeight = pfaChars
            End If

            byteIdx = InStr(1, pfaByteStr, "/FullName", CompareMethod.Text)
            If (byteIdx <> 0) Then
                byteIdx = InStr(byteIdx + 1, pfaByteStr, "(", CompareMethod.Binary)
                pfaChars = Mid$(pfaByteStr, byteIdx + 1)
                byteStr = InStrRev(pfaChars, ")", -1, CompareMethod.Binary)
                If (byteStr > 1) Then : pfaChars = Left$(pfaChars, byteStr - 1)
                End If
                pfaFontName = pfaChars
            End If

            ' The box is read from the text between "{" and the first "}". "{-168 -218 1000 898}
            ' readonly def" gives left -168, bottom -218, right 1000, top 898.
            byteIdx = InStr(1, pfaByteStr, "/FontBBox", CompareMethod.Text)
            If (byteIdx <> 0) Then
                byteIdx = InStr(byteIdx + 1, pfaByteStr, "{", CompareMethod.Binary)
                pfaChars = Mid$(pfaByteStr, byteIdx + 1)
                byteStr = InStr(1, pfaChars, "}", CompareMethod.Binary)
                If (byteStr > 1) Then
                    pfaChars = Left$(pfaChars, byteStr - 1)
                    pfaChars = Trim$(pfaChars)
                    pfaCharNames1 = Split(pfaChars)
                    ' The box fields are filled only when at least four tokens were found;
                    ' otherwise they stay 0.
                    If (pfaCharNames1.Length > 3) Then
                        pfaBBox(0) = Val(pfaCharNames1(0))
                        pfaBBox(1) = Val(pfaCharNames1(1))
                        pfaBBox(2) = Val(pfaCharNames1(2))
                        pfaBBox(3) = Val(pfaCharNames1(3))
                    End If
                End If
            End If

            ' The matrix is read from between "[" and "]", for example [0.001 0 0 0.001 0 0], one
            ' Val per slot.
            byteIdx = InStr(1, pfaByteStr, "/FontMatrix", CompareMethod.Text)
            If (byteIdx <> 0) Then
                byteIdx = InStr(byteIdx + 1, pfaByteStr, "[", CompareMethod.Binary)
                pfaChars = Mid$(pfaByteStr, byteIdx + 1)
                byteStr = InStr(1, pfaChars, "]", CompareMethod.Binary)
                If (byteStr > 1) Then
                    pfaChars = Left$(pfaChars, byteStr - 1)
                    pfaChars = Trim$(pfaChars)
                    pfaCharNames1 = Split(pfaChars)
                    ' Six slots are filled after a check for more than three tokens.
                    If (pfaCharNames1.Length > 3) Then
                        pfaFontMatrix(0) = Val(pfaCharNames1(0))
                        pfaFontMatrix(1) = Val(pfaCharNames1(1))
                        pfaFontMatrix(2) = Val(pfaCharNames1(2))
                        pfaFontMatrix(3) = Val(pfaCharNames1(3))
                        pfaFontMatrix(4) = Val(pfaCharNames1(4))
                        pfaFontMatrix(5) = Val(pfaCharNames1(5))
                    End If
                End If
            End If

            ' The line containing currentfile eexec switches on glyph-width collection, which
            ' continues until a line contains end end.
            byteIdx = InStr(1, pfaByteStr, "currentfile eexec", CompareMethod.Text)
            If (byteIdx <> 0) Then
                pfaCharsFound = True
            End If

            If (pfaCharsFound = True) Then
                ' The end end test runs before the glyph test, so that line itself is not parsed
                ' as a glyph.
                byteIdx = InStr(1, pfaByteStr, "end end", CompareMethod.Text)
                If (byteIdx <> 0) Then
                    pfaCharsFound = False
                Else
                    ' Glyph lines start with "/" and, after PFBfile_ConvertToPFAfile's decoding,
                    ' read like "/A 131 RD 15 667 hsbw ...".
                    If (Left$(pfaByteStr, 1) = "/") Then
                        byteIdx = InStr(byteIdx + 1, pfaByteStr, "hsbw", CompareMethod.Text)
                        If (byteIdx <> 0) Then
                            ' The text before hsbw is split on spaces. Token 0 is the glyph name,
                            ' token 3 the side bearing and token 4 the width, so the example gives
                            ' LSB 15 and width 667.
                            pfaChars = Left$(pfaByteStr, byteIdx - 1)
                            pfaChars = Trim$(pfaChars)
                            pfaCharNames1 = Split(pfaChars)
                            encoding_ArrSize = -1
                            ' The glyph name is looked up by linear search over the encoding. Only
                            ' the first code with that name gets the width; glyphs with no code in
                            ' the encoding are skipped.
                            For y = 0 To pfaCharCount - 1
                                If (pfaCharNames(y) = Mid$(pfaCharNames1(0), 2)) Then
                                    ' Val on the token keeps just its leading number.
                                    pfaCharWidths(y) = Val(pfaCharNames1(4))
                                    pfaCharLSBs(y) = Val(pfaCharNames1(3))
                                    Exit For
                                End If
                            Next y
                        End If
                    End If
                End If
            End If

            ' The next line starts right after this one's terminator; a following LF in a CRLF
            ' pair becomes an empty line.
            wps_NextBytePosition = wps_NextBytePosition + lfPosition

        Loop

        '// Find the lowest and highest defined Char Values
        pfaLowestCharVal = pfaCharNames.Length - 1
        pfaHighestCharVal = 0
        For numChars = 0 To pfaCharNames.Length - 1
            If (pfaCharNames(numChars) <> "") Then
                If (numChars < pfaLowestCharVal) Then : pfaLowestCharVal = numChars
                End If
                If (numChars > pfaHighestCharVal) Then : pfaHighestCharVal = numChars
                End If
            End If
        Next numChars

        ' If no code has a name, the lowest value still points at an empty slot and is set to -1,
        ' the same value used when conversion fails.
        If ((pfaCharNames.Length = 0) OrElse (pfaCharNames(pfaLowestCharVal) = "")) Then pfaLowestCharVal = -1

        '// Font descriptor Flag Values based on Typeface Attributes.
        pfaFlags = 0

        '// Flags:
        '// ////////
        '// 1 = FixedPitch, 4 = Symbolic, 32 = Nonsymbolic
        If (pfaIsSymbolic = True) Then
            ' These are PDF font-descriptor flags: 4 for symbolic, 32 for non-symbolic, and 1 for
            ' fixed pitch below. Exactly one of the first two is always set.
            pfaFlags = pfaFlags + 4
        Else : pfaFlags = pfaFlags + 32
        End If

        ' A font not declared fixed-pitch is still flagged fixed-pitch when every non-zero width
        ' is the same. Widths {0, 600, 600} qualify; {500, 600} do not.
        If (pfaIsFixedPitch = False) Then
            Dim idx1 As Integer
            Dim uniqueWidth As Integer
            For idx1 = 0 To pfaCharWidths.Length - 1
                If (pfaCharWidths(idx1) <> 0) Then
                    If (uniqueWidth = 0) Then
                        uniqueWidth = pfaCharWidths(idx1)
                    Else
                        If (pfaCharWidths(idx1) <> uniqueWidth) Then
                            uniqueWidth = 0
                            Exit For
                        End If
                    End If
                End If
            Next idx1
            ' uniqueWidth stays non-zero only when every non-zero width matched the first one. If
            ' all widths are zero, it stays 0 and no flag is added.
            If (uniqueWidth <> 0) Then
                pfaFlags = pfaFlags + 1
                pfaIsFixedPitch = True
            End If
        Else : pfaFlags = pfaFlags + 1
        End If

        Return True

    End Function

    '----------------------------------------------------------------------

    Public Function PFBfile_BuildPFMfile(ByVal pfbStream As System.IO.Stream, _
                                         ByVal pfmStream As System.IO.Stream) As Boolean
        ' A separate PFA stream is created and released, but the decryption below uses its own
        ' in-memory stream.
        Dim pfaStream As System.IO.Stream
        pfaStream = Nothing

        ' The PFB is read from position 0 downstream, because the converter seeks to absolute
        ' offsets.
        pfaStream = New System.IO.MemoryStream
        pfbStream.Position = 0
        Dim pfaFontName As String = ""
        Dim pfaBBox(0) As Integer
        Dim pfaCharWidths(0) As Integer
        Dim pfaCharNames(0) As String
        Dim pfaCharCount As Integer
        Dim pfaFontMatrix(0) As Double
        Dim pfaCharLSBs(0) As Integer
        Dim pfaLowestCharVal As Integer
        Dim pfaHighestCharVal As Integer
        Dim pfaSpaceCharVal As Integer
        Dim pfaFlags As Integer
        ' The literals and Nothing passed for ByRef outputs bind to temporaries, so underline,
        ' weight, italic angle, pitch and symbolic results are discarded. Only the name, box,
        ' widths, names and character range are used.
        PFBfile_GetDecryptedInfo(pfbStream, _
                        pfaFontName, pfaBBox, pfaCharNames, pfaCharWidths, pfaCharCount, _
                        0, 0, "", 0.0, _
                        Nothing, Nothing, pfaFontMatrix, pfaCharLSBs, _
                        pfaLowestCharVal, pfaHighestCharVal, pfaSpaceCharVal, pfaFlags)
        pfaStream.Close()
        pfaStream.Dispose()

        ' When parsing fails or no code is named, nothing is written to pfmStream, and the
        ' function returns False.
        If (pfaLowestCharVal <> -1) Then
            '//Create the PFM File Stream From the PFB Info
            PFM_BuildStream(pfmStream, pfaBBox(3), pfaBBox(1), pfaCharWidths, pfaCharNames, pfaLowestCharVal, pfaHighestCharVal, pfaFontName)
        End If

        ' pfmStream is closed and disposed on both paths, so the caller cannot use it after this
        ' call, and any data must be read from the underlying storage.
        pfmStream.Close()
        pfmStream.Dispose()

        ' The result matches the condition under which the PFM was built.
        Return (pfaLowestCharVal <> -1)

    End Function

    '----------------------------------------------------------------------

    Public Function PFBfile_ConvertToPFAfile(ByVal inpStream As System.IO.Stream, _
                                             ByVal outStream As System.IO.Stream, _
                                             ByVal decryptData As Boolean) As Boolean

        '// Purpose: Convert a PFB font stream into a PFA font stream.
        '//  The binary (eexec) segment is either written as hex text, or decrypted
        '//  with the CharStrings and Subrs decoded into text commands.

        PFBfile_ConvertToPFAfile = False

        '// Each PFB segment starts with a 6 byte header:
        '//  &H80, segment type (1 = ASCII, 2 = Binary), 4-byte segment length (low byte first)

        Dim segmentHead(5) As Byte          '//6 bytes for each segment section

        ' The first segment header is at offset 0, and its last four bytes give the ASCII length,
        ' little-endian.
        Dim segment1_size As Integer                 '//Get ASCII segment size
        inpStream.Position = 0
        inpStream.Read(segmentHead, 0, 6)   '//Read off 6 bytes to get size
        ' Example: header bytes 80 01 10 27 00 00 give 0x2710 = 10000, so the binary header is
        ' expected at 6 + 10000.
        segment1_size = PFA_4BytesToLONG(segmentHead(5), segmentHead(4), segmentHead(3), segmentHead(2), 0, False)

        Dim segment2_size As Integer                 '//Get BINARY segment size
        ' The binary segment's header should start right after the ASCII data.
        inpStream.Position = 6 + segment1_size
        inpStream.Read(segmentHead, 0, 6)

        Dim searchIdx As Integer
        ' If no 0x80 0x02 header sits there, the stream is searched for one and the ASCII length
        ' is recomputed from where it is found.
        If ((segmentHead(0) <> &H80) Or (segmentHead(1) <> &H2)) Then
            inpStream.Position = 8
            ' Look for the binary header
            For searchIdx = 0 To CInt(inpStream.Length - 6)
                ' The scan reads byte by byte from offset 8. Past the end, ReadByte returns -1,
                ' which matches neither marker byte.
                Dim headByte1 As Integer = inpStream.ReadByte
                If headByte1 = &H80 Then
                    Dim headByte2 As Integer = inpStream.ReadByte
                    If headByte2 = &H2 Then
                        ' The length is the marker's position minus the 6-byte first header. Every
                        ' 0x80 0x02 pair found overwrites it, so the last pair in the stream
                        ' decides.
                        segment1_size = CInt(inpStream.Position - 2) - 6
                    End If
                End If
            Next searchIdx
        End If

        '// The ASCII segment must lie within the stream
        If ((segment1_size < 0) OrElse (segment1_size > (inpStream.Length - 6))) Then
            ' An ASCII length that cannot fit in the stream after its header ends the conversion
            ' with False before anything is written.
            Exit Function
        End If

        ' The array holds one byte more than the segment; only the first segment1_size bytes are
        ' read and used.
        Dim segment1Byte(0 To segment1_size) As Byte
        inpStream.Position = 6
        inpStream.Read(segment1Byte, 0, segment1_size)

        Dim segmentStr As String = ""
        ' The ASCII segment is also decoded to text and split into lines below; the lines are not
        ' used further in this method.
        segmentStr = ArrayB_GetString(segment1Byte, 0, segment1_size)

        '//Text Usually ends before the point segment 2 starts
        Dim lfPosition As Integer = InStr(1, segmentStr, vbLf, CompareMethod.Binary)
        Dim crPosition As Integer = InStr(1, segmentStr, vbCr, CompareMethod.Binary)
        Dim segmentStrLines(0) As String
        If ((crPosition > lfPosition) And (lfPosition = 0)) Then
            segmentStrLines = Split(segmentStr, vbCr)
        Else
            segmentStrLines = Split(segmentStr, vbLf)
        End If

        '// Load the Binary segment
        Dim segmentHex(5) As Byte

        ' The binary header is read at the position the ASCII length now points to, whether that
        ' came from the first header or from the search.
        inpStream.Position = 6 + segment1_size
        inpStream.Read(segmentHex, 0, 6)
        ' The binary length is little-endian, like the first segment's.
        segment2_size = PFA_4BytesToLONG(segmentHex(5), segmentHex(4), segmentHex(3), segmentHex(2), 0, False)

        '// The binary segment must lie within the stream
        If ((segment2_size < 0) OrElse (segment2_size > Math.Max(0L, inpStream.Length - (6 + segment1_size + 6)))) Then
            ' The binary data must fit between its header and the end of the stream, or the
            ' conversion ends with False before the output is touched.
            Exit Function
        End If

        ' As with the ASCII array, one extra byte is allocated and only segment2_size bytes are
        ' filled.
        Dim segment2Byt(0 To segment2_size) As Byte
        inpStream.Position = 6 + segment1_size + 6
        inpStream.Read(segment2Byt, 0, segment2_size)

        '// Add the ASCII Text to the new PFA stream file
        outStream.Position = 0
        ' The ASCII segment is copied unchanged, without its 6-byte header, and the binary part
        ' follows it directly.
        outStream.Write(segment1Byte, 0, segment1_size)

        Dim byteIdx As Integer

        ' Without decryption, the binary segment becomes hex text with no line breaks, two
        ' characters per byte.
        If (decryptData = False) Then
            '//To read single byte and turn into string digits
            Dim byteSec2Hex As String = ""
            Dim parsedByte As String

            '//Copy the binary part of the PFB file as hex text
            '//directly into the PFA file after the ASCII section
            For byteIdx = 0 To segment2_size - 1
                '//Render a pair of characters for each binary character
                byteSec2Hex = Hex(segment2Byt(byteIdx))
                '//Need to add 0 on the front if it is not paired
                If (Len(byteSec2Hex) = 1) Then byteSec2Hex = "0" & byteSec2Hex
                ' Hex gives upper-case digits, and a single digit is padded, so 0x0A is written as
                ' the two bytes '0' 'A'.
                parsedByte = Mid(byteSec2Hex, 1, 1)
                outStream.WriteByte(Asc(parsedByte))
                parsedByte = Mid(byteSec2Hex, 2, 1)
                outStream.WriteByte(Asc(parsedByte))
            Next byteIdx

        Else
            '//Decrypt the eexec section (key 55665), then decrypt (key 4330) and decode
            '//the CharStrings and Subrs entries into text commands.
            Dim const_C1 As Long = 52845        '// Multiplication constant
            ' The same key constants as PFA_DecryptByte; that function does the arithmetic, so
            ' these two locals are not used in the loop.
            Dim const_C2 As Long = 22719        '// Addition constant

            ' The eexec key carries across the whole binary segment. The four leading random bytes
            ' of the decrypted text are not skipped and are written out like the rest.
            Dim iterationsR As UInt16 = 55665
            Dim charStringR As UInt16
            Dim lastChars As String = ""

            Dim segmentCharStrings As Boolean = False
            Dim segmentSubrs As Boolean = False

            Dim spacePos As Integer
            Dim charStringLen As Integer
            Dim charStringIdx As Integer

            Dim charStringByte As UInt16
            Dim decryptedByte As UInt16
            Dim charStringBytes(0) As Byte
            Dim charStringCmds As String = ""
            Dim cmdIdx As Integer = 0

            ' Each byte is decrypted once with the eexec key. Inside the Subrs or CharStrings
            ' part, the bytes of each entry are then decrypted a second time.
            For byteIdx = 0 To segment2_size - 1
                decryptedByte = PFA_DecryptByte(segment2Byt(byteIdx), iterationsR)
                ' lastChars is a rolling window of the last 12 decrypted characters, used to spot
                ' section names and the RD or -| marker that precedes each encrypted entry.
                lastChars = lastChars & Chr(decryptedByte)
                ' Twelve characters is exactly the length of /CharStrings, which the equality test
                ' below depends on.
                If (Len(lastChars) > 12) Then lastChars = Right(lastChars, 12)

                ' Once either section has been seen, every remaining byte goes through this
                ' branch, because neither flag is ever cleared.
                If (segmentCharStrings Or segmentSubrs) Then
                    '// Start of an encrypted CharString: "<len> RD " or "<len> -| "
                    If ((Right(lastChars, 4) = " RD ") Or (Right(lastChars, 4) = " -| ")) Then
                        ' The marker occupies window positions 9..12, so the length is the number
                        ' ending at position 8. In "dup 5 23 RD " the last space at or before 8 is
                        ' at 6.
                        spacePos = InStrRev(lastChars, " ", 8, CompareMethod.Binary)
                        ' Mid from that space through position 8 gives " 23", and Val reads 23.
                        ' Lengths of more than seven digits would not fit in the window.
                        charStringLen = CInt(Val(Mid(lastChars, spacePos, 8 - spacePos + 1)))
                        ' -1 makes the marker's trailing space, the current byte, fall to the
                        ' plain write below. The entry's own bytes then fill indices 0 to
                        ' length-1.
                        charStringIdx = -1
                        ' Every CharString or Subrs entry restarts from the CharString key, as the
                        ' Type 1 format requires.
                        charStringR = 4330
                        ' The buffer is reallocated for each entry. A length of 0 gives an empty
                        ' array, and no byte then passes the index test below.
                        ReDim charStringBytes(charStringLen - 1)
                    End If

                    ' Only bytes inside the current entry are decrypted again and buffered; bytes
                    ' outside an entry go straight to the output.
                    If ((charStringIdx >= 0) And (charStringIdx < charStringLen)) Then
                        ' The second decryption takes the once-decrypted byte as its cipher input,
                        ' advancing charStringR independently of the eexec key.
                        charStringByte = PFA_DecryptByte(decryptedByte, charStringR)
                        decryptedByte = charStringByte
                        charStringBytes(charStringIdx) = decryptedByte
                        ' The entry is written only after its last byte arrives, as decoded
                        ' command text in place of its encrypted bytes.
                        If (charStringIdx = charStringLen - 1) Then
                            '// Write the decoded CharString commands as text
                            charStringCmds = PFA_DecodeCharStringBytes(charStringBytes, charStringLen)
                            ' The command text is converted to bytes one character per byte; it
                            ' contains only digits, minus signs, letters and spaces.
                            ReDim charStringBytes(Len(charStringCmds) - 1)
                            For cmdIdx = 0 To charStringBytes.Length - 1
                                charStringBytes(cmdIdx) = Asc(Mid(charStringCmds, cmdIdx + 1, 1))
                            Next cmdIdx
                            outStream.Write(charStringBytes, 0, charStringBytes.Length)
                        End If
                    Else
                        ' Bytes between entries, such as the NP or ND that follow an entry, and
                        ' the dup and name text before the next one, pass through once-decrypted.
                        outStream.WriteByte(decryptedByte)
                    End If
                    ' The index grows on every byte of the section. After an entry's last byte it
                    ' runs past the length, and the bytes that follow are treated as ordinary
                    ' text.
                    charStringIdx = charStringIdx + 1
                End If

                ' Before either section starts, every decrypted byte is written unchanged while
                ' the window is checked for the two section names.
                If ((Not segmentCharStrings) And (Not segmentSubrs)) Then
                    ' The test needs the whole 12-character window to equal /CHARSTRINGS in any
                    ' letter case, so it fires on the byte completing the name.
                    If (UCase(lastChars) = "/CHARSTRINGS") Then segmentCharStrings = True
                    ' /Subrs only has to end the window. Whichever name appears first switches the
                    ' rest of the segment into entry decoding.
                    If (Right(UCase(lastChars), 6) = "/SUBRS") Then segmentSubrs = True
                    outStream.WriteByte(decryptedByte)
                End If
            Next byteIdx
        End If

        ' True is returned only after the ASCII data and the whole binary segment have been
        ' written.
        PFBfile_ConvertToPFAfile = True

    End Function

End Module
